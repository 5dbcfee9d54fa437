' Backs a data-entry screen for agent records held in table SAM_tDSAgentMst. It takes XML requests
' and answers with XML that carries data and messages. Each public entry point parses its request
' through objXMLMsg into ColnEntVar (environment values) and dsOM (screen data). FnAsgnXMLToStrVar
' then copies the user, menu, operation tag and branch into fields and builds strUnqID, which
' names the connection and transaction that objTxn opens afterwards. FnFetchFrmDB fills the screen
' for new, modify and queued-review operations. FnSetToDB saves new and changed records into the
' TTUnAuthorized queue and approves or rejects queued ones. Replies are string arrays whose
' element 0 is a status code and element 1 the reply XML.
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.clsUtility
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONO.Loans_DAL
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.OM_Reports
Namespace OM_Loans
Public Class OM_Servtax_mst_Add
    ''' <summary>
    ''' Screen dataset; row 0 of SAM_tDSAgentMst is the record being worked on. Each entry point
    ''' replaces it with a fresh parse, and approval replaces it with the queued copy.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Environment values filled by each FuncGetXMLString parse and read by FnRtnEntColValue with
    ''' keys such as "evUsrId" and "evOprtnTag".
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String
    ''' <summary>
    ''' "Y" marks a failed step inside an open transaction, and FnSetToDB rolls back when it sees
    ''' it. FnSetToDB clears it to "" at the start, and any value other than "Y" counts as no
    ''' failure.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    Dim strKeyID As String
    ''' <summary>
    ''' Record key in the form BrID|AgentID; for example, branch "001" with agent "17" gives
    ''' "001|17". FnSetToDB declares a local of the same name, so its queue keys never touch this
    ''' field.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    ''' <summary>
    ''' Message list grown by FuncAppendMessage and written into each reply by FuncSetXMLString.
    ''' </summary>
    Dim StrErrMsg As String
    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse in this class; it is set through ScrXmlSchema.
    ''' </summary>
    Dim XMLSchema As String
    ''' <summary>
    ''' Caption source read by FnReadCaption to label the AGENTID value in the new-id message.
    ''' </summary>
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Menu id, user id and login date-time joined with no separator; for example, menu "Servmst"
    ''' and user "U1" give "ServmstU1" followed by the date-time text. Every objTxn, DAL and queue
    ''' call in this class uses it as its key.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' HDU_PK_ID from row 0 of TBLCONTROLDEF; the "U" fetch uses it to read one queued entry.
    ''' </summary>
    Dim strPKID As String
    Dim strBRSID As String
    Dim strLyears As String
    Dim strLMon As String
    Dim strLDay As String
    Dim strUYears As String
    Dim strUmon As String
    Dim strUday As String
    Dim strLAmt As String
    Dim strUAmt As String
    Dim dsUna As New DataSet
    Dim strLper As String
    Dim strUper As String
    Dim strslabdet As String
    ''' <summary>
    ''' When ParentMnuId is not empty, the save paths also queue ParentXML under the parent menu
    ''' before the screen's own entry.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim strOprBrID As String
    Dim strTName As String
    Dim StrDispFld As String
    Dim strCrtdDtTime As String
    ''' <summary>
    ''' Queue access for unauthorized changes: check, fetch, insert, update, approve, reject and
    ''' delete. Every call except the check and the "U" read is keyed by menu, the BrID|AgentID key
    ''' and branch. An insert or update returning "-1" counts as success and "0" as failure. A fetch
    ''' returning "0" means no entry exists.
    ''' </summary>
    Dim objApprval As New TTUnAuthorized.TTUnAuthorized
    Dim strBusnsDt As String
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Data access for this screen. The code treats "-1" in element 0 as success and parses XML
    ''' from element 1.
    ''' </summary>
    Dim objDAL As New Loans_DAL.DAL_Servtax_mst_Add
    ''' <summary>
    ''' Owns the connection and the transaction, both looked up by strUnqID; begin, commit, rollback
    ''' and close all go through it.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Agent-id sequence. GetNextValue supplies the id shown on a new record. SetNextValue is
    ''' called after the insert and can return a different value.
    ''' </summary>
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objDrafts As New TTDraft.DAL_Draft
    Dim objTdll As New TTDeveloper.StrManip
    Dim objDALComm As New clsYrEndRoutine
    ''' <summary>
    ''' Every parse in this class passes this value to FuncGetXMLString as the schema.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal value As String)
            XMLSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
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
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' XML queued under ParentMnuId. FnSetToDB inserts it only when the parent menu has no queued
    ''' entry for the same key.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Calls SetNextValue for the purpose and branch and reads row 0 of the XML it returns. When
    ''' the Changed column is not "0", the function returns the Value column; otherwise it returns
    ''' strCurVal unchanged. For example, current "17" with Changed "1" and Value "18" returns "18",
    ''' while Changed "0" returns "17".
    ''' </summary>
    Private Function FnSetNextAgentID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim NextVal As String
            Dim DtSet As New DataSet
            Dim DtSet1 As New DataSet
            DtSet1 = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If (DtSet1.Tables(0).Rows(0)("Changed") <> "0") Then
                NextVal = DtSet1.Tables(0).Rows(0)("Value")
            Else
                NextVal = strCurVal
            End If
            Return NextVal
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses strXML again into Coln and a new DS, then writes the rebuilt XML back through the
    ''' ByRef strXML. Most environment values are read from the field ColnEntVar rather than Coln;
    ''' every caller here passes ColnEntVar, so the two are the same array. Only evBusnsDt is read
    ''' from Coln.
    ''' </summary>
    Public Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim dsTmp As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")
            ' strUnqID must exist before objTxn opens a connection, so callers run this method
            ' before FuncCreateConnection.
            strUnqID = strMnuID & strUsrID & strLogDt
            ' Either lookup throws when the request lacks SAM_tDSAgentMst or lacks a row in
            ' TBLCONTROLDEF, so every request handled here must carry both.
            strTName = DS.Tables("SAM_tDSAgentMst").TableName
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads screen data according to the operation tag and returns the status and reply XML. The
    ''' connection opened here is closed in Finally on every exit, including the early return for
    ''' "U".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim s As String
        Dim arrRtn As String()
        Dim strSQL As String
        Try
            ' ReDim(2) makes indexes 0 to 2; only 0 and 1 are filled.
            ReDim arrRtn(2)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' dsOM is replaced here by the parse inside FnAsgnXMLToStrVar, so the earlier parse
            ' only serves to fill ColnEntVar.
            FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Builds the queue key from the request's BrID and AgentID before either column is
            ' changed below.
            strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID")
            Dim strBrid As String = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID")
            Select Case strOPRTN
                ' New record: the DAL rate row for the branch is fetched, and a proposed AgentID
                ' is drawn from the "STXTDS" sequence. The CGST, SGST, UGST and IGST values are
                ' copied into CGSTNo, SGSTNo, UTGSTNo and IGSTNo only when the call returns "-1"
                ' and at least one row. Otherwise those four columns keep their request values.
                Case "N"
                    Dim dsGetAutoRateAgent As DataSet
                    Dim arrRtnGSTRate As String()
                    dsGetAutoRateAgent = New DataSet()
                    arrRtn = objDAL.FnGetGSTRate(strUnqID, strBrid)
                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID") = FnGetAutoNum(strUnqID, "STXTDS", dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID"))
                    If arrRtn(0) = "-1" Then
                        dsGetAutoRateAgent = objTdll.FnXMLToDS(arrRtn(1), "")
                        If dsGetAutoRateAgent.Tables.Count > 0 Then
                            If dsGetAutoRateAgent.Tables(0).Rows.Count > 0 Then
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("CGSTNo") = dsGetAutoRateAgent.Tables(0).Rows(0).Item("CGST")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("SGSTNo") = dsGetAutoRateAgent.Tables(0).Rows(0).Item("SGST")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("UTGSTNo") = dsGetAutoRateAgent.Tables(0).Rows(0).Item("UGST")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("IGSTNo") = dsGetAutoRateAgent.Tables(0).Rows(0).Item("IGST")

                            End If
                        End If
                    End If
                ' Modify: the saved record is loaded by AgentID and copied column by column into
                ' the screen row. A few names differ between source and target; for example,
                ' STEligiblePercentagetoGov feeds ELIGOV and STEligiblePercentage feeds ELIPERC.
                ' When the fetch fails or returns no rows, the request values stay.
                Case "M"
                    Dim dsDSA As New DataSet
                    Dim dsDSAGrd As New DataSet
                    Dim dsDSAFld As New DataSet
                    Dim STXTDSAgentID As String = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID")
                    arrRtn = objDAL.FnGetDSAField(strUnqID, STXTDSAgentID)
                    If arrRtn(0) = "-1" Then
                        dsDSA = objTdll.FnXMLToDS(arrRtn(1), "")
                        If dsDSA.Tables.Count > 0 Then
                            If dsDSA.Tables(0).Rows.Count > 0 Then
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") = dsDSA.Tables(0).Rows(0).Item("BrID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID") = dsDSA.Tables(0).Rows(0).Item("AgentID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentName") = dsDSA.Tables(0).Rows(0).Item("AgentName")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("DOB") = dsDSA.Tables(0).Rows(0).Item("DOB")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Addr1") = dsDSA.Tables(0).Rows(0).Item("Addr1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Addr2") = dsDSA.Tables(0).Rows(0).Item("Addr2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Addr3") = dsDSA.Tables(0).Rows(0).Item("Addr3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("City") = dsDSA.Tables(0).Rows(0).Item("City")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("State") = dsDSA.Tables(0).Rows(0).Item("State")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Pincode") = dsDSA.Tables(0).Rows(0).Item("Pincode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Mobile") = dsDSA.Tables(0).Rows(0).Item("Mobile")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Fax") = dsDSA.Tables(0).Rows(0).Item("Fax")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Glheadid") = dsDSA.Tables(0).Rows(0).Item("Glheadid")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Email") = dsDSA.Tables(0).Rows(0).Item("Email")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentStatus") = dsDSA.Tables(0).Rows(0).Item("AgentStatus")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("TDSLimit") = dsDSA.Tables(0).Rows(0).Item("TDSLimit")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("TDSRate") = dsDSA.Tables(0).Rows(0).Item("TDSRate")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("ELIGIBLE") = dsDSA.Tables(0).Rows(0).Item("ELIGIBLE")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("PAN") = dsDSA.Tables(0).Rows(0).Item("PAN")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("GSTNo") = dsDSA.Tables(0).Rows(0).Item("GSTNo")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("CGSTNo") = dsDSA.Tables(0).Rows(0).Item("CGSTNo")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("SGSTNo") = dsDSA.Tables(0).Rows(0).Item("SGSTNo")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("UTGSTNo") = dsDSA.Tables(0).Rows(0).Item("UTGSTNo")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("IGSTNo") = dsDSA.Tables(0).Rows(0).Item("IGSTNo")

                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("TDSSECTION") = dsDSA.Tables(0).Rows(0).Item("TDSSECTION")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("LIMIT") = dsDSA.Tables(0).Rows(0).Item("LIMIT")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("ELIGOV") = dsDSA.Tables(0).Rows(0).Item("STEligiblePercentagetoGov")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("ELIPERC") = dsDSA.Tables(0).Rows(0).Item("STEligiblePercentage")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("PERC") = dsDSA.Tables(0).Rows(0).Item("PERC")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("REGNO") = dsDSA.Tables(0).Rows(0).Item("REGNO")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("NATURE") = dsDSA.Tables(0).Rows(0).Item("Nature")
                            End If
                        End If
                    End If

                    ' The grid rows for the same agent are fetched separately and added to the
                    ' reply.
                    arrRtn = objDAL.FuncSelDSA_GRD(strUnqID, STXTDSAgentID)
                    If arrRtn(0) = "-1" Then
                        dsDSAGrd = objTdll.FnXMLToDS(arrRtn(1), "")
                        ' DataSet.Merge matches tables by name, so the rename makes the grid
                        ' arrive as table ITEMDET in dsOM.
                        dsDSAGrd.DataSetName = "NewDataSet"
                        dsDSAGrd.Tables(0).TableName = "ITEMDET"
                        dsOM.Merge(dsDSAGrd)
                    End If
                ' Queued review: the entry is read by strPKID. Item 0 of its first row holds the
                ' queued record as XML, which is parsed again. The reply is built from that copy
                ' rather than from dsOM.
                Case "U"
                    Dim dsAuth As New DataSet
                    Dim dsApprv As New DataSet
                    arrRtn = objApprval.FnGETUnAuth(strUnqID, strPKID)
                    dsAuth = objTdll.FnXMLToDS(arrRtn(1), "")
                    dsApprv = objTdll.FnXMLToDS(dsAuth.Tables(0).Rows(0).Item(0), "")
                    ' Called with ColnEntVar before the reply is built, so whatever it puts there
                    ' reaches the returned XML.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    arrRtn(0) = "-1"
                    arrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsApprv, StrErrMsg)
                    Return arrRtn
            End Select

            ' "N", "M" and any other unmatched tag arrive here and return dsOM with "-1".
            arrRtn(0) = "-1"
            arrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return arrRtn
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves or decides a record by operation tag: "NC" inserts a new record, "MC" queues a change,
    ''' "A" approves and "R" rejects. Every write runs in one ReadCommitted transaction. The
    ''' transaction commits only when no step has set strTxnFlg to "Y" (or, for "NC", strInsFlg to
    ''' "0"); otherwise it rolls back. A tag matching none of the four returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim strErr As String
        Try
            Dim dsUnAuth As DataSet
            Dim dsDraft As DataSet
            Dim dsTemp As DataSet
            Dim strQuery As String
            Dim strVal As String
            Dim Def(2) As String
            Dim arrDraft(2) As String
            Dim arrRtn(2) As String
            Dim strConfigPath As String
            Dim arrRtnReceipt(2) As String
            Dim arrRtnServ(2) As String
            Dim strTaskVal As String
            Dim ProcessAppr As String
            Dim ErrorStatus As String
            Dim ErrorCode As String
            Dim strCtlgHistID As String
            Dim dsOMXML As DataSet
            Dim dsTDSXML As DataSet
            Dim strGetNxtDT As String
            Dim strXMLOM As String
            Dim j As Integer
            Dim arrRtnChkBrid As String()
            Dim FailureErrWord As String
            Dim dsError As DataSet
            Dim arrRtnDup As String()
            Dim strErrorStr As String
            Dim strAppDescription As String
            Dim strTDXml As String
            Dim StrNewAgentID As String
            Dim strScrMVal As String
            Dim strInsFlg As String
            ' Cleared so a "Y" left by an earlier call cannot force a rollback.
            strTxnFlg = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Read from the first parse. FnSetNextAgentID later uses this branch value when it
            ' commits the id sequence.
            Dim strBrid As String = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID")
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' The request is rebuilt into its normalized form here, and that form is what the DAL
            ' procedures receive.
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID")
            Select Case strOPRTN
                ' New record: the branch check runs first, and any result other than "-1" returns
                ' V012 without opening a transaction. On a successful insert, the sequence is
                ' committed and the record is queued for approval. Queue failure sets strInsFlg to
                ' "0", which rolls everything back with E001; otherwise the transaction commits
                ' with P006.
                Case "NC"
                    StrDispFld = strUsrID
                    ' Snapshot stored in the queue; it is rebuilt below when the committed id
                    ' differs, so the queue holds the final id.
                    strXMLOM = objTdll.FnDSToXML(dsOM)
                    ' The request goes to the stored procedure with its values still escaped. The
                    ' wrapper gives it a single root element.
                    strQuery = strXml
                    strQuery = "<MAINTAG>" & strQuery & "</MAINTAG>"
                    '-----BIZ VALIDATION-----
                    arrRtnChkBrid = objDAL.FnSAM_sChkBrid(strUnqID, strQuery)
                    If arrRtnChkBrid(0) = "-1" Then
                        objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        Def = objDAL.FnSAM_sSerTaxMstInsert(strUnqID, strQuery)
                        If Def(0) = "-1" Then
                            If arrRtnChkBrid(0) = "-1" Then
                                ' If the sequence moved since the fetch, the committed id replaces
                                ' the one shown. For example, request "17" with the sequence
                                ' returning "18" changes the row, the key to "BrID|18" and the
                                ' queue XML, and adds a P010 message showing 18.
                                StrNewAgentID = FnSetNextAgentID(strUnqID, dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID"), "STXTDS", strBrid)
                                If dsOM.Tables(0).Rows(0).Item("AgentID") <> StrNewAgentID Then
                                    dsOM.Tables(0).Rows(0).Item("AgentID") = StrNewAgentID
                                    strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + StrNewAgentID
                                    strXMLOM = objTdll.FnDSToXML(dsOM)
                                    Dim str_KeyVal1 As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrCaptnSchema, " ", "AGENTID")
                                    str_KeyVal1 = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(str_KeyVal1 & "|" & str_KeyVal1, objTdll.FNReadResource("P010", strLang, "MSG"))
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", str_KeyVal1 & " : " & StrNewAgentID, "")
                                End If
                            Else
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"), "")
                                arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            'INS ON Auth tables after Successful operation ----STARTS
                            If Not _ParentMnuId = "" Then
                                ' A "0" result means the parent menu has no entry for this key.
                                ' The parent XML is queued first, and the screen's own entry only
                                ' when that succeeds; a failed parent insert also sets strInsFlg.
                                arrRtnChkBrid = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                If arrRtnChkBrid(0) = "0" Then
                                    arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                    If arrRtnChkBrid(0) = "-1" Then
                                        arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strXMLOM)
                                        If Not arrRtnChkBrid(0) = "-1" Then
                                            strInsFlg = "0"
                                        End If
                                    Else
                                        strInsFlg = "0"
                                    End If
                                Else
                                    arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strXMLOM)
                                    If Not arrRtnChkBrid(0) = "-1" Then
                                        strInsFlg = "0"
                                    End If
                                End If
                            Else
                                arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strXMLOM)
                                If Not arrRtnChkBrid(0) = "-1" Then
                                    strInsFlg = "0"
                                End If
                            End If
                            'INS ON Auth tables after Successful operation ----ENDS
                            If strTxnFlg = "Y" Or strInsFlg = "0" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                            End If
                            ' Element 0 of the returned array is whatever the last queue call put
                            ' there, because arrRtnChkBrid is reused for each step.
                            arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' Insert failure rolls back and reports V002 with the fixed text about
                            ' an existing agent. Element 0 stays the branch check's "-1".
                            objTxn.FuncRollbackTransaction(strUnqID)
                            dsError = objTdll.FnXMLToDS(Def(1), "")
                            ErrorStatus = dsError.Tables(0).Rows(0).Item("Msg")
                            strErrorStr = "Agent Already Exists in the Branch"
                            FailureErrWord = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strErrorStr, objTdll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", FailureErrWord, "")
                            arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"), "")
                        arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    Return arrRtnChkBrid
                ' Change to an existing record. After the branch check, FnChkApprv returning "0"
                ' rejects the change with E001 and rolls back. Otherwise the record is inserted
                ' into the queue when it has no entry there (parent first when a parent menu is
                ' set), or its entry is updated. Any queue call returning "0" sets strTxnFlg.
                Case "MC"
                    StrDispFld = strUsrID
                    strQuery = strXml
                    strQuery = "<MAINTAG>" & strQuery & "</MAINTAG>"
                    arrRtnChkBrid = objDAL.FnSAM_sChkBrid(strUnqID, strQuery)
                    If arrRtnChkBrid(0) = "-1" Then
                        objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        arrRtnChkBrid = objApprval.FnChkApprv(strUnqID, strMnuID)
                        If arrRtnChkBrid(0) = "0" Then
                            strTxnFlg = "Y"
                            objTxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            strXMLOM = objTdll.FnDSToXML(dsOM)

                            ' arrRtn, not arrRtnChkBrid, holds this result, so the
                            ' insert-or-update choice below depends only on whether the entry
                            ' already exists.
                            arrRtn = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)

                            If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"

                            If arrRtn(0) = "0" Then
                                If Not _ParentMnuId = "" Then
                                    arrRtnChkBrid = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                    If arrRtnChkBrid(0) = "0" Then
                                        arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                        If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                                        If arrRtnChkBrid(0) = "-1" Then
                                            arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strXMLOM)
                                            If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                                        End If
                                    Else
                                        arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strXMLOM)
                                        If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                                    End If
                                Else
                                    arrRtnChkBrid = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strXMLOM)
                                    If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                                End If
                            Else
                                ' An existing queue entry is overwritten with the new snapshot, so
                                ' a second modification before approval replaces the first.
                                arrRtnChkBrid = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strXMLOM, strUsrID, strLogDt)
                                If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                            End If
                            ' P001 or E001 is chosen from strTxnFlg, which each queue step above
                            ' sets when it fails.
                            If strTxnFlg <> "Y" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                                arrRtnChkBrid(1) = StrErrMsg
                                arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                ' Element 0 is forced to "-1" on success; on the E001 path it
                                ' keeps the last queue call's result.
                                arrRtnChkBrid(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                                arrRtnChkBrid(1) = StrErrMsg
                                arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            ' The commit or rollback runs after the reply is built, so a failure
                            ' in commit or rollback is caught only by the outer Catch.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                            End If
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"), "")
                        arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    Return arrRtnChkBrid
                ' Approval: FnApprove's code picks the path. "1" applies the queued record. "2"
                ' reports P014 with status "-1". "3", "4" and "5" map to P007, V040 and P008 and
                ' roll back. For example, code "4" gives V040 and a rollback.
                Case "A"
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    arrRtnChkBrid = objApprval.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                    ' Every code except "1" and "2" marks the transaction for rollback, so "2"
                    ' commits without writing any record.
                    If Not arrRtnChkBrid(0) = "1" And Not arrRtnChkBrid(0) = "2" Then strTxnFlg = "Y"
                    If arrRtnChkBrid(0) = "1" Then
                        Dim dsRet As DataSet
                        Dim dsVal As DataSet
                        dsRet = New DataSet()
                        dsVal = New DataSet()
                        dsRet = objTdll.FnXMLToDS(arrRtnChkBrid(1), "")
                        ' The approved XML stored in the queue replaces dsOM, so the reply shows
                        ' the approved record, and strQuery is rebuilt from this copy.
                        dsVal = objTdll.FnXMLToDS(dsRet.Tables(0).Rows(0).Item(0), "")
                        dsOM = dsVal.Copy()
                        strQuery = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strQuery = "<MAINTAG>" & strQuery & "</MAINTAG>"
                        ' Menu "Servmst" uses FnSAM_sApprSerMst; any other menu uses the MOD
                        ' variant, which also receives the menu id.
                        If strMnuID = "Servmst" Then
                            arrRtnChkBrid = objDAL.FnSAM_sApprSerMst(strUnqID, strQuery, strOPRTN)
                        Else
                            arrRtnChkBrid = objDAL.FnSAM_sApprSerMstMOD(strUnqID, strQuery, strOPRTN, strMnuID)
                        End If
                        If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                        ' The queue entry is deleted even when applying failed; both results feed
                        ' strTxnFlg. P003 is reported only when the delete returns "-1" and
                        ' nothing failed before it.
                        arrRtnChkBrid = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                        If arrRtnChkBrid(0) = "-1" And strTxnFlg <> "Y" Then
                            ProcessAppr = "P003"
                        Else
                            ' Any failure reports E001 with element 0 forced to "0".
                            arrRtnChkBrid(0) = "0"
                            ProcessAppr = "E001"
                        End If
                    Else
                        If arrRtnChkBrid(0) = "2" Then
                            ProcessAppr = "P014"
                            ' Status "-1" is reported for code "2" although no record was applied.
                            arrRtnChkBrid(0) = "-1"
                        ElseIf arrRtnChkBrid(0) = "3" Then
                            ProcessAppr = "P007"
                        ElseIf arrRtnChkBrid(0) = "4" Then
                            ProcessAppr = "V040"
                        ElseIf arrRtnChkBrid(0) = "5" Then
                            ProcessAppr = "P008"
                        End If
                    End If
                    ' The message text is read in the user's language, strLang.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, ProcessAppr, IIf(ProcessAppr = "E001", "ERROR", "Process"), objTdll.FNReadResource(ProcessAppr, strLang, "MSG"), "")
                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return arrRtnChkBrid
                Case "R"
                    ' The rejection sends the request XML, not the queued copy, to the DAL.
                    strQuery = strXml
                    strQuery = "<MAINTAG>" & strQuery & "</MAINTAG>"
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' A rejection is removed from the queue and then passed to the same DAL
                    ' procedure with operation "R". The reply message depends on both the queue
                    ' and the DAL results.
                    arrRtnChkBrid = objApprval.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                    If strMnuID = "Servmst" Then
                        arrRtnChkBrid = objDAL.FnSAM_sApprSerMst(strUnqID, strQuery, strOPRTN)
                    Else
                        arrRtnChkBrid = objDAL.FnSAM_sApprSerMstMOD(strUnqID, strQuery, strOPRTN, strMnuID)
                    End If
                    ' arrRtnChkBrid now holds the DAL result. A failed reject call counts only
                    ' through strTxnFlg, which was set at the step above.
                    If arrRtnChkBrid(0) = "0" Then strTxnFlg = "Y"
                    If arrRtnChkBrid(0) = "-1" And strTxnFlg <> "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                        arrRtnChkBrid(1) = StrErrMsg
                        arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' Failure reports E001 with element 0 forced to "0", then rolls back
                        ' below.
                        arrRtnChkBrid(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        arrRtnChkBrid(1) = StrErrMsg
                        arrRtnChkBrid(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    Return arrRtnChkBrid
            End Select

        Catch ex As Exception
            ' Any exception rolls back the open transaction and is rethrown to the caller.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletion performs no database work: it parses the request and echoes dsOM with status "-1".
    ''' The Catch and Finally use whatever strUnqID an earlier call left in the field.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strErr As String
        Try
            Dim arRtn(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            arRtn(0) = "-1"
            arRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arRtn
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' For every control and event, this parses the request and echoes dsOM with status "-1"; no
    ''' data is changed.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsTemp As DataSet
            Dim strSchemeCode As String
            dsTemp = New DataSet
            Dim arrRtn(2) As String
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            arrRtn(0) = "-1"
            arrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrRtn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Starts a blank screen with BrID set from the environment branch. The request must already
    ''' carry a row in SAM_tDSAgentMst, or the assignment throws.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrRtn(2) As String
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            arrRtn(0) = "-1"
            arrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrRtn
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds strUnqID itself, because FnAsgnXMLToStrVar is not called here. It then asks the
    ''' shared DAL for the list named by purpose, passing empty collections, and returns the result
    ''' as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim colnQuery As New Collection
            Dim collFetchedColn As New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt
            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, collFetchedColn, colnQuery)
            Return objTdll.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the Value column of the first row that GetNextValue yields for the purpose and
    ''' branch, as a string. With no rows, the function falls through and returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String)
        Dim Ds As DataSet
        Dim Ds1 As DataSet
        Try
            Ds = New DataSet
            Ds1 = New DataSet
            Ds = objTdll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, StrBrid), "")
            If Ds.Tables(0).Rows.Count > 0 Then
                FnGetAutoNum = CStr(Ds.Tables(0).Rows(0).Item("Value"))
                Return FnGetAutoNum
            End If
        Catch
            Throw
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Writes one UI instruction row into TBLOMTASK for control CtlID. By default it overwrites the
    ''' last row; IsNewDataRow appends a row first. For example, with 3 rows the index is 2, and
    ''' IsNewDataRow raises it to 3 and adds a row there. An empty table without IsNewDataRow gives
    ''' index -1 and throws. Any flag left at Nothing (character code 0) is written as an empty
    ''' string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim drow As DataRow
        Dim intRowCnt As Integer
        Try

            intRowCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intRowCnt = intRowCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCnt Then
                    drow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CTLID") = CtlID
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it on every row. An empty
    ''' ItmVal leaves the new column DBNull. Adding a column name that already exists throws
    ''' DuplicateNameException, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim intCount As Integer = 0
            For intCount = 0 To DSet.Tables(0).Rows.Count - 1
                If Not ItmVal = "" Then
                    DSet.Tables(0).Rows(intCount).Item(ItmName) = ItmVal.ToString()
                End If
            Next
        Catch
            Throw
        End Try
    End Function
End Class
End Namespace
