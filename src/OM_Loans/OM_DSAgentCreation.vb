' Backs an agent master screen by turning its XML message into a screen DataSet (dsOM) and an
' entity collection (ColnEntVar), then acting on the operation tag in evOprtnTag. FnFetchFrmDB
' prepares data before the user commits. FnSetToDB saves through a maker-checker queue of XML
' snapshots keyed "branch|agent": new agents are inserted and queued, changes are only queued,
' approval writes the queued snapshot to the master and deletes the entry, and rejection passes
' the screen to the master update with tag R. FnAsgnXMLToStrVar fills the shared fields, above all
' strUnqID, which names the connection and transaction every DAL call uses, so it runs before any
' database work. Most public methods return a three-slot string array: slot 0 is a status ("-1" on
' the success paths here) and slot 1 is the screen XML with the appended messages. All per-request
' state lives in fields, so overlapping calls on one instance would overwrite each other.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.Loans_DAL
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper

Namespace OM_Loans
Public Class OM_DSAgentCreation

    ''' <summary>
    ''' Screen dataset shared by all methods, with table SAM_tDSAgentMst row 0 holding the agent
    ''' being worked on. It is replaced on each parse, and on approval by the queued snapshot.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity values with ev* keys (evScrId, evUsrId, evOprtnTag and so on), filled by
    ''' FuncGetXMLString and read back through FnRtnEntColValue.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String
    ''' <summary>
    ''' Failure flag for the current transaction: "Y" means roll back. Each failed step in FnSetToDB
    ''' sets it.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    Dim strKeyID As String
    ''' <summary>
    ''' Key of the fetched record as BrID|AgentID. It is passed to FnReturnRecStatusEnt when the
    ''' queued snapshot is loaded.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    ''' <summary>
    ''' Message list carried through a request. FuncAppendMessage returns it extended, and
    ''' FuncSetXMLString embeds it in the reply.
    ''' </summary>
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    Dim strScrID, strUsrID, OprBrID, strOPRTN As String
    ''' <summary>
    ''' strUnqID joins menu ID, user ID and log time. It is the connection and transaction key for
    ''' objTxn and every DAL call, so it must be built before FuncCreateConnection.
    ''' </summary>
    Dim strMnuID, strLogDt, strUnqID As String
    ''' <summary>
    ''' Primary key taken from TBLCONTROLDEF. The U branch of FnFetchFrmDB uses it to find the
    ''' queued record.
    ''' </summary>
    Dim strPKID As String
    Dim strBRSID As String
    Dim strLyears, strLMon, strLDay, strUYears, strUmon, strUday, strLAmt, strUAmt As String
    Dim dsUna As New DataSet
    Dim strLper As String
    Dim strUper As String
    Dim strslabdet As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim strOprBrID As String
    Dim strTName As String
    ''' <summary>
    ''' Display value stored with each queue entry. Both commit paths set it to the user ID.
    ''' </summary>
    Dim StrDispFld As String
    Dim strCrtdDtTime As String
    ''' <summary>
    ''' Queue helper used for every unauthorized-entry check, fetch, insert, update, approve, reject
    ''' and delete call in this class.
    ''' </summary>
    Dim objApprval As New TTUnAuthorized
    Dim strBusnsDt As String
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    ''' <summary>
    ''' Agent DAL used for the branch and existence checks, the insert, the master update and the
    ''' field and grid fetches.
    ''' </summary>
    Dim objDAL As New DAL_DSAgentCreation
    ''' <summary>
    ''' Connection and transaction manager. Every call on it is keyed by strUnqID.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objDrafts As New DAL_Draft
    Dim objTdll As New StrManip
    Dim objDALComm As New clsYrEndRoutine

    ''' <summary>
    ''' Schema text passed to every FuncGetXMLString call in this class.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption XML. FnSetToDB reads the caption for the agent's Category from it to build the
    ''' renumbering message.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = ScrCaptnSchema
        End Get
        Set(ByVal value As String)
            ScrCaptnSchema = value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, NC and MC also place a queue entry under this menu ID with the same
    ''' branch|agent key, holding ParentXML, if that menu has no entry for the key yet.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Passes the current agent ID to SetNextValue for this purpose (the Category) and branch, then
    ''' reads the first row of the reply. If Changed is not "0", Value is returned; otherwise
    ''' strCurVal is returned unchanged. For example, Changed "1" with Value "A11" gives "A11", and
    ''' Changed "0" gives back the ID passed in. The caller compares the result with the screen ID
    ''' to detect a renumber.
    ''' </summary>
    Private Function FnSetNextAgentID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim StrNxtScheme As String
            Dim dsSeq As New DataSet
            Dim dsXml As New DataSet
            dsXml = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
            If dsXml.Tables(0).Rows(0)("Changed") <> "0" Then
                StrNxtScheme = dsXml.Tables(0).Rows(0)("Value")
            Else
                StrNxtScheme = strCurVal
            End If
            Return StrNxtScheme
        Catch ex As Exception
            Throw
        End Try
    End Function

    '    @function       :  FnAsgnXMLToStrVar()
    '    @Arguments      :  1. inputxml(StrXML)
    '                       2. Collection(ColnEntVar)
    '                       3. DataSet(ds)
    '    @Pupose         :  Assign XML values 
    '    @Return         :  STRING 
    '    @Modified       :  07/06/2007
    '**************************************************************************************************************************************

    Public Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' DS is ByRef, so the caller's dataset is swapped for a fresh one before parsing.
            ' strXML is also ByRef and comes back re-serialized from the parsed data.
            DS = New DataSet

            Dim dsTemp As New DataSet

            '************* Fetches the Table Name,PrimaryKey ID,Screen ID from the XMLMessage String(StrXML)************************************************
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            ' After this round-trip the caller holds the serialization of the parsed data, not the
            ' text it sent.
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)

            ' These ev* values are read from the ColnEntVar field rather than from Coln. Every
            ' caller in this class passes ColnEntVar as Coln, so both name the same collection.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Only the business date is read from Coln. Below, strUnqID is built with no
            ' separator: menu "M1", user "U7" and time "T9" give "M1U7T9". The shared connection
            ' for the request is opened under that key.
            strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")
            '********************* FOR other process ******************************************************************
            strUnqID = strMnuID & strUsrID & strLogDt
            ' Both lookups need the parsed message to contain SAM_tDSAgentMst and a TBLCONTROLDEF
            ' with at least one row. If either is missing, the access raises an exception, which
            ' is rethrown.
            strTName = DS.Tables("SAM_tDSAgentMst").TableName
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ''********************************************************************************************************

        Catch

            Throw
        End Try

    End Function

    '    @function       :  FnFetchFrmDB() 
    '    @Arguments      :  1. XmlStr(stry contains xml fileds)
    '    @Pupose         :  Fetches Datails from DB 
    '    @Return         :  Dataset(strarrfetch) 
    '    @Created        :  07/06/2007
    '************************************************************************************************************************************************
    '   FETCH Function.

    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Prepares the screen for an operation tag. N assigns a fresh agent number, M loads the
        ' stored agent and its grid, and U loads the queued snapshot awaiting approval. Any other
        ' tag echoes the parsed screen back with status "-1".
        Try
            Dim StrArFetch(2) As String
            Dim StrSearch As String
            ' The message is parsed here and again inside FnAsgnXMLToStrVar. The second parse
            ' replaces dsOM and also sets strUnqID, which the connection below needs.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)
            strConn = objBConfg.GetCnStr        'Getting Connection String

            ' Opens the connection named by strUnqID. The Finally block closes it on every exit,
            ' including the early Return in the U branch.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Built before N assigns a number, so for N it holds the AgentID the screen sent.
            strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentID")

            Select Case strOPRTN
                Case Is = "N"
                    ' The number comes from the sequence kept for this Category and branch. LBRID
                    ' mirrors BrID here and in the M branch.
                    dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentID") = FnGetAutoNum(strUnqID, dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Category"), dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID"))
                    dsOM.Tables("SAM_tDSAgentMst").Rows(0)("LBRID") = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID")
                Case Is = "M"
                    strSearch = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentID")
                    Dim dsCat As New DataSet
                    Dim dsGrd As New DataSet
                    Dim ds As New DataSet
                    ' FnGetDSAField looks the agent up by AgentID alone. Stored columns are copied
                    ' onto the screen row, several under other names: Joindt to JoinDate, ExpiryDt
                    ' to ExpiryDate, ResAdd1-3 to resAddr1-3, AddresProof to Residential1,
                    ' TDSAppicable to Tdsapplic. Adding a field means adding a line here, and a
                    ' column name missing on either side makes the row indexer throw.
                    StrArFetch = objDAL.FnGetDSAField(strUnqID, strSearch)
                    ' If the lookup status is not "-1" or no row comes back, the screen keeps what
                    ' it sent, and the grid lookup below still runs.
                    If StrArFetch(0) = "-1" Then
                        dsCat = objTdll.FnXMLToDS(StrArFetch(1))
                        If dsCat.Tables.Count > 0 Then
                            If dsCat.Tables(0).Rows.Count > 0 Then
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentID") = dsCat.Tables(0).Rows(0)("AgentID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentName") = dsCat.Tables(0).Rows(0)("AgentName")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("DOB") = dsCat.Tables(0).Rows(0)("DOB")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("PAN") = dsCat.Tables(0).Rows(0)("PAN")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentStatus") = dsCat.Tables(0).Rows(0)("AgentStatus")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Addr1") = dsCat.Tables(0).Rows(0)("Addr1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Addr2") = dsCat.Tables(0).Rows(0)("Addr2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Addr3") = dsCat.Tables(0).Rows(0)("Addr3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("JoinDate") = dsCat.Tables(0).Rows(0)("Joindt")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("ExpiryDate") = dsCat.Tables(0).Rows(0)("ExpiryDt")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("TDSLimit") = dsCat.Tables(0).Rows(0)("TDSLimit")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("TDSRate") = dsCat.Tables(0).Rows(0)("TDSRate")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("ConstiCode") = dsCat.Tables(0).Rows(0)("ConstiCode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY1") = dsCat.Tables(0).Rows(0)("FY1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY2") = dsCat.Tables(0).Rows(0)("FY2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY3") = dsCat.Tables(0).Rows(0)("FY3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY4") = dsCat.Tables(0).Rows(0)("FY4")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY6") = dsCat.Tables(0).Rows(0)("FY6")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY5") = dsCat.Tables(0).Rows(0)("FY5")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("LFName") = dsCat.Tables(0).Rows(0)("LFName")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("State") = dsCat.Tables(0).Rows(0)("State")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Pincode") = dsCat.Tables(0).Rows(0)("Pincode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Mobile") = dsCat.Tables(0).Rows(0)("Mobile")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Fax") = dsCat.Tables(0).Rows(0)("Fax")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Email") = dsCat.Tables(0).Rows(0)("Email")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Bank") = dsCat.Tables(0).Rows(0)("Bank")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Branch") = dsCat.Tables(0).Rows(0)("Branch")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Account") = dsCat.Tables(0).Rows(0)("Account")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Residential") = dsCat.Tables(0).Rows(0)("Residential")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("City") = dsCat.Tables(0).Rows(0)("City")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("ProofID") = dsCat.Tables(0).Rows(0)("ProofID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resAddr1") = dsCat.Tables(0).Rows(0)("ResAdd1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resAddr2") = dsCat.Tables(0).Rows(0)("ResAdd2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resAddr3") = dsCat.Tables(0).Rows(0)("ResAdd3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Adharno") = dsCat.Tables(0).Rows(0)("ADHARNo")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resCity") = dsCat.Tables(0).Rows(0)("ResCity")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resState") = dsCat.Tables(0).Rows(0)("ResState")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resPincode") = dsCat.Tables(0).Rows(0)("ResPincode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Residential1") = dsCat.Tables(0).Rows(0)("AddresProof")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AddrProofID") = dsCat.Tables(0).Rows(0)("AddresProofID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Tdsapplic") = dsCat.Tables(0).Rows(0)("TDSAppicable")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Gstapplic") = dsCat.Tables(0).Rows(0)("GSTApplicable")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("GSTNO") = dsCat.Tables(0).Rows(0)("GSTNO")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Tenure") = dsCat.Tables(0).Rows(0)("Tenure")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("enrollno") = dsCat.Tables(0).Rows(0)("EnrollNo")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("LBRID") = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID")
                            End If
                        End If
                    End If
                    ' Grid rows for the agent are renamed to NewDataSet/ITEMDET and stored as
                    ' attribute-format XML in DSADet_GrdXml. The whole grid travels inside the
                    ' single master row as one string.
                    StrArFetch = objDAL.FuncSelDSA_GRD(strUnqID, strSearch)
                    If StrArFetch(0) = "-1" Then
                        dsGrd = objTdll.FnXMLToDS(StrArFetch(1))
                        dsGrd.DataSetName = "NewDataSet"
                        dsGrd.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("SAM_tDSAgentMst").Rows(0)("DSADet_GrdXml") = objTdll.FnXMLInAttrFrmt(dsGrd)
                    End If
                Case Is = "U"
                    Dim dsDraft As New DataSet
                    Dim dsXmlField As New DataSet
                    ' Slot 1 of FnGETUnAuth is XML whose first cell is itself the queued screen
                    ' XML, so it is parsed twice. The reply is built from that snapshot, not from
                    ' dsOM.
                    StrArFetch = objApprval.FnGETUnAuth(strUnqID, strPKID)
                    dsDraft = objTdll.FnXMLToDS(StrArFetch(1))
                    dsXmlField = objTdll.FnXMLToDS(dsDraft.Tables(0).Rows(0)(0))
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    StrArFetch(0) = "-1"
                    StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsXmlField, StrErrMsg)
                    Return StrArFetch
            End Select

            ' Reached by N, M and any unmatched tag. The reply is dsOM as updated above.
            StrArFetch(0) = "-1"
            StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return StrArFetch

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    '    @function       :  FnSetToDB()
    '    @Arguments      :  1. strXML(Contains XMLFormat string)
    '                       2. boolean(AllowOverride)
    '    @Pupose         :  Sets the informations to the database
    '    @Return         :  StringArray
    '**************************************************************************************************************************************
    '   Insert Function.

    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        ' Commits the screen for operation tags NC (new), MC (modify), A (approve) and R (reject).
        ' Any other tag leaves the Select without a Return, so the function returns Nothing. Each
        ' path that opens a ReadCommitted transaction on strUnqID records failures in strTxnFlg,
        ' then rolls back on "Y" and commits otherwise.
        Try
            Dim StrArTrans(2) As String
            Dim StrArFetch(2) As String
            Dim strKeyVal As String
            Dim ArrError(2) As String
            Dim strMsgCodeScvd, strAuditXmlStr As String
            Dim strMsgParams As String

            Dim strMsgCode As String
            Dim strMsgDesc As String
            Dim dsCat As DataSet
            Dim strCatID As String
            Dim strNextNo As String
            Dim StrResult As String
            Dim strBRID As String
            Dim strXmlMsg As String
            Dim StrArResult(2) As String


            ' Cleared because the field survives between calls; a "Y" left from an earlier request
            ' would force a rollback.
            strTxnFlg = ""
            ' This first parse only feeds the ev* reads and strBRID. FnAsgnXMLToStrVar then parses
            ' again into a fresh dsOM and sets strUnqID, and the next parse and serialize rebuild
            ' strXml from that result.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Branch used as the sequence key when the new agent is renumbered.
            strBRID = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID")

            Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            strConn = objBConfg.GetCnStr        'Getting Connection String
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Queue key in the form branch|agent, such as "001|A10". It is computed here, and
            ' again when the agent is renumbered below.
            strKeyVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentID")
            '*******************************  INSERT ******************************
            Select Case strOPRTN
                Case "NC"
                    StrDispFld = strUsrID

                    ' Audit snapshot taken before the insert. It becomes the queued XML, and it is
                    ' taken again if the agent is renumbered.
                    strAuditXmlStr = objTdll.FnDSToXML(dsOM)
                    ' The screen XML keeps its values escaped. MAINTAG gives the fragment a single
                    ' root element.
                    strXmlMsg = strXml
                    strXmlMsg = "<MAINTAG>" & strXmlMsg & "</MAINTAG>"

                    ' Two gates come before any write. FnSAM_sChkBrid must return "-1", otherwise
                    ' V012 is reported. FnSAM_sDSAChkExists must then return "-1", otherwise V002
                    ' names the branch from the reply's Msg column. Neither check runs inside the
                    ' transaction.
                    StrArFetch = objDAL.FnSAM_sChkBrid(strUnqID, strXmlMsg)
                    Dim strdob As String
                    strdob = dsOM.Tables(0).Rows(0)("DOB")
                    If StrArFetch(0) = "-1" Then
                        StrArTrans = objDAL.FnSAM_sDSAChkExists(strUnqID, strXmlMsg)
                        If StrArTrans(0) = "-1" Then

                            ' The transaction starts only after both gates. If the insert fails,
                            ' it rolls back, appends message 91 and returns at once with the
                            ' insert's status in slot 0.
                            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                            StrArFetch = objDAL.FnSAM_sInsDSAgentDetls(strUnqID, strXmlMsg)
                            If StrArFetch(0) = "-1" Then
                                ' If the sequence reports a number other than the screen's
                                ' AgentID, the screen row, the queue key and the audit snapshot
                                ' all switch to it, and P010 tells the user the number assigned.
                                strNextNo = FnSetNextAgentID(strUnqID, dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentID"), dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Category"), strBRID)
                                If dsOM.Tables(0).Rows(0)("AgentID") <> strNextNo Then
                                    dsOM.Tables(0).Rows(0)("AgentID") = strNextNo
                                    strKeyVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID") + "|" + strNextNo
                                    strAuditXmlStr = objTdll.FnDSToXML(dsOM)

                                    'Audit
                                    strMsgParams = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, " ", dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Category"))
                                    ' The caption is joined to itself with "|" as the P010
                                    ' parameters, and the new number is appended after " : ".
                                    strMsgParams = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strMsgParams & "|" & strMsgParams, objTdll.FNReadResource("P010", strLang, "MSG"))
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strMsgParams & " : " & strNextNo)
                                End If
                            Else
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"))
                                StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return StrArFetch
                            End If

                            ' With a parent menu, a parent entry holding ParentXML is added only
                            ' when FnFetchFrmUnAuth returns "0" for that menu and key. The agent's
                            ' own entry follows only if the parent insert returned "-1". Without a
                            ' parent menu, only the own entry is inserted. Here any insert not
                            ' returning "-1" sets the flag.
                            If _ParentMnuId <> "" Then
                                StrArFetch = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID)
                                If StrArFetch(0) = "0" Then
                                    StrArFetch = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                    If StrArFetch(0) = "-1" Then
                                        StrArFetch = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strAuditXmlStr)
                                        If StrArFetch(0) <> "-1" Then
                                            StrResult = "0"
                                            strTxnFlg = "Y"
                                        End If
                                    Else
                                        StrResult = "0"
                                        strTxnFlg = "Y"
                                    End If
                                Else
                                    ' A non-"0" fetch means the parent menu already has an entry
                                    ' for this key. It is left as is, and only the own entry is
                                    ' added.
                                    StrArFetch = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strAuditXmlStr)
                                    If StrArFetch(0) <> "-1" Then
                                        StrResult = "0"
                                        strTxnFlg = "Y"
                                    End If
                                End If
                            Else
                                StrArFetch = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strAuditXmlStr)
                                If StrArFetch(0) <> "-1" Then
                                    StrResult = "0"
                                    strTxnFlg = "Y"
                                End If
                            End If


                            ' The agent insert and the queue entries commit or roll back together.
                            ' "Y" also undoes the insert and reports E001; otherwise P006 is
                            ' reported.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"))
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"))
                            End If
                            StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else
                            ' No transaction was begun on this path, so there is nothing to roll
                            ' back. The reply's Msg column supplies the branch named in V002.
                            dsCat = objTdll.FnXMLToDS(StrArTrans(1))
                            strCatID = dsCat.Tables(0).Rows(0)("Msg")

                            strMsgDesc = "Data. Agent Already Exists in the Branch  " & strCatID & "  Kindly Add As SubBranch in the Respective Branch"
                            strMsgCodeScvd = objXMLMsg.FnAssgnMsgParam(strMsgDesc, objTdll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", strMsgCodeScvd)
                            StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"))
                        StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' Slot 0 carries the status of the last DAL or queue call on the path taken,
                    ' for example "-1" from the final queue insert on success.
                    Return StrArFetch
                Case Is = "MC"

                    ' MC only queues the modified snapshot. The master table is written later by
                    ' approval.
                    StrDispFld = strUsrID

                    strXmlMsg = strXml
                    strXmlMsg = "<MAINTAG>" & strXmlMsg & "</MAINTAG>"

                    ' Same branch gate as NC, with V012 when it fails.
                    StrArFetch = objDAL.FnSAM_sChkBrid(strUnqID, strXmlMsg)

                    If StrArFetch(0) = "-1" Then

                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                        '''''''''''''''''''''''''''Check if the record is authorized '''''''''''21/11/2009
                        StrArFetch = objApprval.FnChkApprv(strUnqID, strMnuID)
                        ' A "0" from FnChkApprv for this menu ends the request with a rollback and
                        ' E001 before anything is queued.
                        If StrArFetch(0) = "0" Then
                            strTxnFlg = "Y"
                            objTxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"))
                            StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else

                            strAuditXmlStr = objTdll.FnDSToXML(dsOM)
                            ' If an own entry for this key already exists (status other than "0"),
                            ' FnUpdateUnAuth overwrites it with the new snapshot, so repeated
                            ' edits before approval leave one queued version. With no entry,
                            ' insertion follows the same parent-then-own order as NC. In this
                            ' branch a failed call is detected by status "0".
                            StrArResult = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID)

                            ''''''15/10/2009
                            If StrArFetch(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                            If StrArResult(0) = "0" Then
                                ''*  If there is no old XML available
                                If _ParentMnuId <> "" Then
                                    StrArFetch = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID)
                                    If StrArFetch(0) = "0" Then
                                        StrArFetch = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                        If StrArFetch(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                        If StrArFetch(0) = "-1" Then
                                            StrArFetch = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strAuditXmlStr)
                                            If StrArFetch(0) = "0" Then
                                                strTxnFlg = "Y"
                                            End If
                                        End If
                                    Else
                                        StrArFetch = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strAuditXmlStr)
                                        If StrArFetch(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                    End If
                                Else
                                    StrArFetch = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strAuditXmlStr)
                                    If StrArFetch(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If
                                End If
                            Else
                                StrArFetch = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID, StrDispFld, strAuditXmlStr, strUsrID, strLogDt)
                                If StrArFetch(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If
                            End If

                            ' The P001 or E001 message follows the status of the insert or update above.
                            If StrArFetch(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"))
                                StrArFetch(1) = StrErrMsg
                                StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                StrArFetch(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"))
                                StrArFetch(1) = StrErrMsg
                                StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If

                            ' The message above depends on the last queue status alone, while the
                            ' commit depends on the flag, which collects every "0" seen along the
                            ' way.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                            End If


                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"))
                        StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    Return StrArFetch
                Case Is = "A"

                    ' FnApprove's status chooses the path. 1 applies the queued change. 2 reports
                    ' P014 and is turned into "-1". 3, 4 and 5 report P007, V040 and P008. Every
                    ' status other than 1 and 2 sets the flag, so those paths roll back.
                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    StrArFetch = objApprval.FnApprove(strUnqID, strMnuID, strKeyVal, strOprBrID, strUsrID, strLogDt)

                    If StrArFetch(0) <> "1" And StrArFetch(0) <> "2" Then
                        strTxnFlg = "Y"
                    End If

                    If StrArFetch(0) = "1" Then
                        Dim dsTemp As New DataSet
                        Dim dsXmlField As New DataSet
                        dsTemp = objTdll.FnXMLToDS(StrArFetch(1))
                        ' The queued snapshot replaces dsOM, so the reply shows the approved
                        ' record. The master update below uses the screen XML rebuilt from it.
                        dsXmlField = objTdll.FnXMLToDS(dsTemp.Tables(0).Rows(0)(0))
                        dsOM = dsXmlField.Copy
                        strXmlMsg = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strXmlMsg = "<MAINTAG>" & strXmlMsg & "</MAINTAG>"
                        ' The master update gets the snapshot as screen XML wrapped in MAINTAG
                        ' with tag "A". The queue entry is then deleted in the same transaction.
                        StrArFetch = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strXmlMsg, strOPRTN)
                        If StrArFetch(0) = "0" Then
                            strTxnFlg = "Y"
                        End If

                        StrArFetch = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, strKeyVal, strOprBrID)
                        If StrArFetch(0) = "0" Then
                            strTxnFlg = "Y"
                        End If

                        ' P003 is reported only when the delete returned "-1" and no step set the
                        ' flag. Otherwise slot 0 is forced to "0" and E001 is reported. For
                        ' example, an update returning "0" followed by a successful delete still
                        ' gives E001 and a rollback.
                        If StrArFetch(0) = "-1" And strTxnFlg <> "Y" Then
                            strMsgCode = "P003"
                        Else
                            StrArFetch(0) = "0"
                            strMsgCode = "E001"
                        End If
                    ElseIf StrArFetch(0) = "2" Then
                        ''****2 specifies record not available for the corresponding key 
                        strMsgCode = "P014"
                        StrArFetch(0) = "-1"
                    ElseIf StrArFetch(0) = "3" Then
                        ''*** 3 specifies this operation cannot be performed as the next
                        'nth level authorization pending. 
                        strMsgCode = "P007"
                    ElseIf StrArFetch(0) = "4" Then
                        strMsgCode = "V040"
                        ''5 specifies Operator cannot authorize his own operation.  
                    ElseIf StrArFetch(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                    ' The message type is ERROR only for E001; every other code is sent as
                    ' Process.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgCode, IIf(strMsgCode = "E001", "ERROR", "Process"), objTdll.FNReadResource(strMsgCode, strLang, "MSG"))
                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' The reply is built from dsOM: the approved snapshot for status 1, and the
                    ' screen as sent for every other status.
                    StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return StrArFetch

                Case Is = "R"

                    ' Rejection calls FnReject for the key, then sends the screen XML to the same
                    ' master update used by approval, with tag "R". Both run in one transaction.
                    strXmlMsg = strXml
                    strXmlMsg = "<MAINTAG>" & strXmlMsg & "</MAINTAG>"

                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    StrArFetch = objApprval.FnReject(strUnqID, strMnuID, strKeyVal, strOprBrID)
                    If StrArFetch(0) = "0" Then
                        strTxnFlg = "Y"
                    End If

                    ' StrArFetch is overwritten by the update's result, so a failed FnReject shows
                    ' only through strTxnFlg. The check below then turns the message into E001.
                    StrArFetch = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strXmlMsg, strOPRTN)
                    If StrArFetch(0) = "0" Then
                        strTxnFlg = "Y"
                    End If
                    If StrArFetch(0) = "-1" And strTxnFlg <> "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"))
                        StrArFetch(1) = StrErrMsg
                        StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        StrArFetch(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"))
                        StrArFetch(1) = StrErrMsg
                        StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If


                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    Return StrArFetch

            End Select
        Catch ex As Exception
            ' Any exception rolls back the open transaction and closes the connection. The Finally
            ' block then closes it again, so FuncCloseConnection is reached twice on this path.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    '-----------------------Calling Internal using UIEvents
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrArFetch(2) As String
            ' Only re-serializes the screen XML. No database row is removed, and StrArFetch(0) is
            ' "-1".
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            StrArFetch(0) = "-1"
            StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrArFetch
        Catch ex As Exception
            ' Rollback and close act on whatever connection strUnqID names at that moment, since
            ' this method opens none itself.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Every control and event gets the same reply: the parsed screen re-serialized with status
        ' "-1".
        Try
            Dim dsDS As New DataSet
            Dim StrArFetch(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            StrArFetch(0) = "-1"


            StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrArFetch

        Catch
            Throw
        End Try
    End Function

    '''' For Initializing BrID ON Page Load
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Starts from a fresh dsOM and stamps the operator's branch into BrID, so a new screen
        ' opens on the user's branch. The message must carry SAM_tDSAgentMst with at least one
        ' row.
        Try
            Dim StrArFetch(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            StrArFetch(0) = "-1"
            StrArFetch(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrArFetch

        Catch
            Throw
        End Try
    End Function

    '''''''''''''' this function is used to Arrange The String Into XML format to fill the ListView Controls
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        ' Builds strUnqID itself instead of calling FnAsgnXMLToStrVar, and in doing so overwrites
        ' the shared user, menu and log fields. It returns plain dataset XML, not the three-slot
        ' array.
        Try
            dsOM = New DataSet
            Dim Cola As New Collection
            Dim Coln As Collection

            Coln = New Collection

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt

            ' The list for this purpose comes from the common DAL, which is given two empty
            ' collections and the request key.
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, Coln, Cola)

            Return objTdll.FnDSToXML(dsOM)

        Catch
            Throw
        End Try

    End Function

    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String)
        ' Asks GetNextValue for the next value for this purpose and branch. Unlike
        ' FnSetNextAgentID it passes no current value. It returns the first row's Value, or
        ' Nothing when the reply has no rows.
        Try
            Dim dsSeq As New DataSet
            Dim dsXml As New DataSet
            Dim StrNxtScheme As String

            dsSeq = objTdll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, StrBrid))
            If dsSeq.Tables(0).Rows.Count > 0 Then
                StrNxtScheme = dsSeq.Tables(0).Rows(0)("Value")
            Else
                Return Nothing
            End If
            Return StrNxtScheme

        Catch
            Throw
        Finally
        End Try

    End Function

    '*************************************************************************************************************************************
    '    @function       :  FnTaskGroup()
    '    @Arguments      :  1. DataSet(dsTask)
    '                       2. STRING(CtrID)
    '                       3. STRING(enable)
    '                       4. STRING(Visible)
    '                       5. STRING(Readonly)
    '    @Pupose         :  CREATES A DATAROW IN DATASET(dsTask)
    '    @Created        :  21/05/2007
    '**************************************************************************************************************************************
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim rowid As Integer
        Try
            ' Targets the last row of TBLOMTASK by default, so calls without IsNewDataRow
            ' overwrite that row. On an empty table the index is -1 and the write fails.
            rowid = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                ' With IsNewDataRow the next index is used, and a row is appended if the table is
                ' that short. With 3 rows, rowid becomes 3, the test 3 <= 3 holds, and a fourth
                ' row is added and filled.
                rowid = rowid + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= rowid Then
                    Dim rTask As DataRow
                    rTask = dsTask.Tables("TBLOMTASK").NewRow

                    dsTask.Tables("TBLOMTASK").Rows.Add(rTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(rowid)("CTLID") = CtlID

            ' An omitted Char flag defaults to Nothing, which for Char is Chr(0). Such a flag, or
            ' an explicit Chr(0), writes an empty string, so each call rewrites all six settings
            ' of the row. For FocusToCtlID, VB treats "" as equal to Nothing, so "" and an omitted
            ' value both write "".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowid)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowid)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowid)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowid)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowid)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowid)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowid)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowid)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowid)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowid)("CLEARCTL") = ""
            End If
            'To provide focus to complex screens
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowid)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowid)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        Finally
        End Try
    End Function

    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds ItmName as a string column to the first table and sets it to ItmVal in every row.
        ' An empty ItmVal leaves the new column DBNull in all rows, and a table with no rows gets
        ' only the column. Adding a name the table already has raises DuplicateNameException,
        ' which is rethrown.
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim iVar As Integer
            For iVar = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(iVar).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch

            Throw

        End Try
    End Function

End Class
End Namespace
