' Backs a screen that creates, modifies, approves and rejects agent master records held in the
' SAM_tDSAgentMst table of a screen dataset, with every change passing through an approval queue.
' Each public entry point first parses the incoming screen XML into the shared entity collection
' ColnEntVar and the dataset dsOM. FnAsgnXMLToStrVar then copies the session values into fields
' and builds strUnqID, which keys the connection and transaction held by objTxn, so it must run
' before any connection is opened. FnFetchFrmDB prepares data for display by operation tag, and
' FnSetToDB writes it. In FnSetToDB, one transaction covers the agent-table call and the queue
' calls, and the field strTxnFlg decides between commit and rollback. The smaller entry points
' only echo the XML, seed the branch, return list items, or fill control-state rows.
Imports WELNONO.Loans_DAL
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Namespace OM_Loans
''' <summary>
''' Keeps per-call state in instance fields, so one instance should serve one request at a time.
''' Every entry point overwrites dsOM, ColnEntVar and the session fields.
''' </summary>
Public Class OM_UL_ValuerCreation_Add
    'Begin TASK_Class_Var
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity variables parsed from the screen XML by FuncGetXMLString. FnRtnEntColValue reads
    ''' session values such as evUsrId and evOprtnTag from it, and each reply is serialized from it
    ''' together with dsOM.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String
    ''' <summary>
    ''' Rollback marker for FnSetToDB. Any failing step sets it to "Y", and a value other than "Y"
    ''' leads to commit. FnSetToDB resets it at entry because the instance keeps it between calls.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    Dim strKeyID As String
    ''' <summary>
    ''' Queue key in the form BrID|AgentID, built by FnFetchFrmDB. FnSetToDB declares a local of the
    ''' same name, so that method never reads or writes this field.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID, OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' strUnqID is menu id, user id and log time joined with no separator, so menu "M1", user "U7"
    ''' and time "T9" give "M1U7T9". strPKID is the HDU_PK_ID of the control table and is used only
    ''' by the "U" fetch.
    ''' </summary>
    Dim strUnqID, strPKID, strBRSID As String
    Dim strLyears, strLMon, strLDay As String
    Dim strUYears, strUmon, strUday As String
    Dim strLAmt, strUAmt As String
    Dim dsUna As New DataSet
    Dim strLper, strUper As String
    
    Dim strslabdet As String
    ''' <summary>
    ''' The three parent fields are set by the caller. When the parent menu id is not empty, the NC
    ''' and MC saves also queue the parent XML under that menu.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    
    Private strOprBrID As String
    Private strTName As String
    Private StrDispFld As String
    Private strCrtdDtTime As String
    ''' <summary>
    ''' The approval-queue object behind every fetch, insert, update, approve, reject and delete of
    ''' a pending entry in this class.
    ''' </summary>
    Private objApprval As New TTUnAuthorized
    Private strBusnsDt As String
    'End TASK_Class_Var

    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New DAL_WELNONO.clsWELNONO
    Dim objDAL As New DAL_UL_ValuerCreation_Add
    ''' <summary>
    ''' Connection and transaction registry keyed by strUnqID. Begin, commit, rollback and close all
    ''' pass that key, so it must not change between opening and closing.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Agent-id sequence source. FnGetAutoNum reads the next value, and FnSetNextAgentID reconciles
    ''' a value already used.
    ''' </summary>
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objUnAuth As New TTUnAuthorized
    Dim objDrafts As New DAL_Draft
    ''' <summary>
    ''' Helper used for XML to DataSet conversion in both directions, attribute-format XML and
    ''' localized message lookup by code and language.
    ''' </summary>
    Dim objTdll As New StrManip

    Dim objDALComm As New clsYrEndRoutine

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call in this class. The caller must set it before
    ''' calling any entry point.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption XML. The NC save reads the AGENTID label from it to build the message that reports a
    ''' changed agent id.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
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
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Reconciles a proposed id with the sequence. It sends the current value to SetNextValue and
    ''' returns the reported Value when Changed is not "0"; otherwise it returns the value it was
    ''' given. It has no return type, so the caller converts the result with CType.
    ''' </summary>
    Private Function FnSetNextAgentID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsNxtVal As New DataSet
            Dim strNxtVal As New DataSet
            Dim objSeqGen As DAComCon_SeqCreator = Me.objSeqGen

            ' strNxtVal is a DataSet despite its name. It holds the generator's XML reply parsed
            ' into tables.
            strNxtVal = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")

            ' Reads the first row without checking the count, so an empty reply raises an
            ' exception that the Catch rethrows.
            If strNxtVal.Tables(0).Rows(0)("Changed") <> "0" Then
                Return CStr(strNxtVal.Tables(0).Rows(0)("Value"))
            Else
                Return strCurVal
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Parses strXML into Coln and into a new DataSet, then serializes both back into strXML.
    ''' Because both are ByRef, the caller's string and dataset are replaced. The session values are
    ''' read from the field ColnEntVar, so callers pass that field as Coln to have the fresh parse
    ''' read.
    ''' </summary>
    Public Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' The caller's dsOM is replaced here, so a dataset parsed by the caller before this
            ' call is discarded.
            DS = New DataSet
            Dim dsLocal As New DataSet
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
            ' Only the business date is read from the Coln parameter; all other values come from
            ' ColnEntVar.
            strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")
            strUnqID = strMnuID & strUsrID & strLogDt
            ' Tables(name) returns Nothing when the table is absent, so a screen XML without
            ' SAM_tDSAgentMst or TBLCONTROLDEF fails here with a NullReferenceException that is
            ' rethrown.
            strTName = DS.Tables("SAM_tDSAgentMst").TableName
            strPKID = CType(DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prepares the screen data for display according to the operation tag. "N" proposes a new
    ''' agent id, "M" loads the stored agent and its grid, and "U" returns the pending queued copy.
    ''' The array has bound 2, so it has three slots, but only slot 0 (status "-1") and slot 1
    ''' (reply XML) are filled.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim arrFetchData(2) As String
            ' This parse is replaced by the second parse inside FnAsgnXMLToStrVar. The dsOM used
            ' below is the one built by that call.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)
            strConn = objBConfg.GetCnStr
            ' Opens the connection under strUnqID. The Finally closes it on every exit, including
            ' the early return in the "U" branch.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Builds the queue key, for example BrID "001" and AgentID "45" give "001|45". Both
            ' items must be strings for the + operator to concatenate them.
            strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID")
            Select Case strOPRTN
                Case "N"
                    ' Shows the next sequence value, scoped by branch, as the proposed id.
                    ' FnSetToDB's NC branch later passes this id to FnSetNextAgentID, which may
                    ' replace it.
                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID") = FnGetAutoNum(strUnqID, "AGNTID", dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID"))
                Case "M"
                    Dim DSAgent As String = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID")
                    Dim objDSA, Dsals, dscmp As New DataSet
                    ' The lookup uses the AgentID typed on the screen. A status other than "-1",
                    ' no table or no row leaves the screen values as they were sent.
                    arrFetchData = objDAL.FnGetDSAField(strUnqID, DSAgent)
                    If (arrFetchData(0) = "-1") Then
                        objDSA = objTdll.FnXMLToDS(arrFetchData(1), "")
                        If (objDSA.Tables.Count > 0) Then
                            If (objDSA.Tables(0).Rows.Count > 0) Then
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID") = objDSA.Tables(0).Rows(0).Item("AgentID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentName") = objDSA.Tables(0).Rows(0).Item("AgentName")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("DOB") = objDSA.Tables(0).Rows(0).Item("DOB")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("PAN") = objDSA.Tables(0).Rows(0).Item("PAN")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentStatus") = objDSA.Tables(0).Rows(0).Item("AgentStatus")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Addr1") = objDSA.Tables(0).Rows(0).Item("Addr1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Addr2") = objDSA.Tables(0).Rows(0).Item("Addr2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Addr3") = objDSA.Tables(0).Rows(0).Item("Addr3")
                                ' Some source column names differ from the screen names: Joindt
                                ' maps to JoinDate and ExpiryDt maps to ExpiryDate.
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("JoinDate") = objDSA.Tables(0).Rows(0).Item("Joindt")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("ExpiryDate") = objDSA.Tables(0).Rows(0).Item("ExpiryDt")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("TDSLimit") = objDSA.Tables(0).Rows(0).Item("TDSLimit")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("TDSRate") = objDSA.Tables(0).Rows(0).Item("TDSRate")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("ConstiCode") = objDSA.Tables(0).Rows(0).Item("ConstiCode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FY1") = objDSA.Tables(0).Rows(0).Item("FY1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FY2") = objDSA.Tables(0).Rows(0).Item("FY2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FY3") = objDSA.Tables(0).Rows(0).Item("FY3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FY4") = objDSA.Tables(0).Rows(0).Item("FY4")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FY6") = objDSA.Tables(0).Rows(0).Item("FY6")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FY5") = objDSA.Tables(0).Rows(0).Item("FY5")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("LFName") = objDSA.Tables(0).Rows(0).Item("LFName")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("State") = objDSA.Tables(0).Rows(0).Item("State")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Pincode") = objDSA.Tables(0).Rows(0).Item("Pincode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Mobile") = objDSA.Tables(0).Rows(0).Item("Mobile")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Fax") = objDSA.Tables(0).Rows(0).Item("Fax")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Email") = objDSA.Tables(0).Rows(0).Item("Email")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Bank") = objDSA.Tables(0).Rows(0).Item("Bank")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Branch") = objDSA.Tables(0).Rows(0).Item("Branch")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Account") = objDSA.Tables(0).Rows(0).Item("Account")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Residential") = objDSA.Tables(0).Rows(0).Item("Residential")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("City") = objDSA.Tables(0).Rows(0).Item("City")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("ProofID") = objDSA.Tables(0).Rows(0).Item("ProofID")

                            End If

                        End If
                    End If
                    'Order Details Grid Binding
                    arrFetchData = objDAL.FuncSelDSA_GRD(strUnqID, DSAgent)
                    ' Reshapes the grid rows as NewDataSet/ITEMDET and stores them as
                    ' attribute-format XML in the DSADet_GrdXml cell of the agent row, where the
                    ' screen binds its grid.
                    If (arrFetchData(0) = "-1") Then
                        dscmp = objTdll.FnXMLToDS(arrFetchData(1), "")
                        dscmp.DataSetName = "NewDataSet"
                        dscmp.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("DSADet_GrdXml") = objTdll.FnXMLInAttrFrmt(dscmp)
                    End If

                ' Returns the queued copy instead of dsOM. The queue reply is itself XML whose
                ' first table's first cell holds the stored dataset XML, so the value is decoded
                ' twice.
                Case "U"
                    Dim dsXML, dsHist As New DataSet
                    arrFetchData = objApprval.FnGETUnAuth(strUnqID, strPKID)
                    dsXML = objTdll.FnXMLToDS(arrFetchData(1), "")
                    dsHist = objTdll.FnXMLToDS(dsXML.Tables(0).Rows(0)(0), "")
                    ' Runs with ColnEntVar before serialization, so anything it places in that
                    ' collection travels in the reply.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    arrFetchData(0) = "-1"
                    arrFetchData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsHist, StrErrMsg)
                    Return arrFetchData
            End Select
            ' The "N" and "M" branches reach this point, and so do tags with no Case. Those tags
            ' return the parsed screen data unchanged.
            arrFetchData(0) = "-1"
            arrFetchData(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrFetchData
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves according to the tag. "NC" inserts the agent and queues it for approval, "MC" only
    ''' queues or updates the pending change, "A" applies a queued change and removes it, and "R"
    ''' rejects it. Slot 0 carries a status ("-1" is treated as success) and slot 1 the reply XML
    ''' with messages. A tag matching no Case leaves the function without a Return, so it yields
    ''' Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim arrRetVal(2), arrAUnAuth(2), arrTxnData(2), arrUnAuth(2) As String
        Dim strDBResult, strParam, dsnTxnData, strScrMVal As String
        Dim StrBrCode, strRefProcId, strTxnData, strNxtVal, RtnValue, strAgentName, strMsgId As String
        Dim dsExists As DataSet

        Try
            ' Cleared because the instance keeps the flag from earlier calls.
            strTxnFlg = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The branch is captured from the first parse, before FnAsgnXMLToStrVar replaces dsOM,
            ' and is later used as the sequence scope.
            StrBrCode = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID")
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' The local strScrMVal is built here. It is rebuilt in the NC branch if the agent id
            ' changes.
            strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID")
            Select Case strOPRTN
                ' Order of the NC save: branch check, duplicate check, begin transaction, insert,
                ' id reconcile, queue insert, then a single commit or rollback. Failures before
                ' the transaction begins return without any rollback.
                Case "NC"
                    StrDispFld = strUsrID
                    ' Snapshot of the data to queue. It is taken again after an id change so that
                    ' the queued copy carries the final id.
                    dsnTxnData = objTdll.FnDSToXML(dsOM)
                    ' The screen XML keeps its values escaped. Wrapping it in MAINTAG gives the DAL
                    ' a single root element.
                    strTxnData = strXml
                    strTxnData = "<MAINTAG>" & strTxnData & "</MAINTAG>"
                    ' A status other than "-1" from the branch check returns V012 without opening
                    ' a transaction.
                    arrRetVal = objDAL.FnSAM_sChkBrid(strUnqID, strTxnData)
                    If (arrRetVal(0) = "-1") Then
                        ' Status "-1" means no clash was found. Otherwise slot 1 holds a Msg value
                        ' that names the branch where the agent already exists, and that value is
                        ' used in the V002 message.
                        arrUnAuth = objDAL.FnSAM_sDSAChkExists(strUnqID, strTxnData)
                        If arrUnAuth(0) = "-1" Then
                            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.tduDatabaseUpdate)
                            arrRetVal = objDAL.FnSAM_sInsDSAgentDetls(strUnqID, strTxnData)
                            If (arrRetVal(0) = "-1") Then
                                ' Example: the screen proposed "45" and the generator reports
                                ' Changed with Value "46". The row's AgentID becomes "46", the key
                                ' becomes BrID|46, and message P010 shows the caption and "46".
                                RtnValue = CType(FnSetNextAgentID(strUnqID, dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("AgentID"), "AGNTID", StrBrCode), String)
                                ' Assumes the agent table is the first table in dsOM.
                                If dsOM.Tables(0).Rows(0).Item("AgentID") <> RtnValue Then
                                    dsOM.Tables(0).Rows(0).Item("AgentID") = RtnValue
                                    strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + RtnValue
                                    dsnTxnData = objTdll.FnDSToXML(dsOM)
                                    strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, " ", "AGENTID")
                                    strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam & "|" & strParam, objTdll.FNReadResource("P010", strLang, "MSG"))
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strParam & " : " & RtnValue, "")
                                End If
                            Else
                                ' A failed insert rolls back and returns message 91. Slot 0 keeps
                                ' the insert's own status.
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"), "")
                                arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return arrRetVal
                            End If
                            ' When a parent menu is set and FnFetchFrmUnAuth for that menu returns
                            ' "0", the parent XML is queued first and this screen's entry only if
                            ' that insert gives "-1". Any other fetch status queues only this
                            ' screen's entry.
                            If Not _ParentMnuId = "" Then
                                arrRetVal = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                If (arrRetVal(0) = "0") Then
                                    arrRetVal = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                    If (arrRetVal(0) = "-1") Then
                                        arrRetVal = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, dsnTxnData)
                                        ' Any queue insert whose status is not "-1" marks the
                                        ' transaction for rollback.
                                        If Not (arrRetVal(0) = "-1") Then
                                            strTxnFlg = "Y"
                                        End If
                                    Else
                                        strTxnFlg = "Y"
                                    End If
                                Else
                                    arrRetVal = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, dsnTxnData)
                                    If Not (arrRetVal(0) = "-1") Then strTxnFlg = "Y"
                                End If
                            Else
                                arrRetVal = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, dsnTxnData)
                                If Not (arrRetVal(0) = "-1") Then strTxnFlg = "Y"
                            End If
                            ' The single decision point for the NC path: rollback with E001 when
                            ' flagged, commit with P006 otherwise. Slot 0 keeps the status of the
                            ' last call made.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                            End If
                            arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' Duplicate-agent path. No transaction was started, so nothing needs
                            ' rolling back.
                            dsExists = objTdll.FnXMLToDS(arrUnAuth(1), "")
                            strAgentName = CType(dsExists.Tables(0).Rows(0)("Msg"), String)
                            Dim msgnew As String = "Data. Agent Already Exists in the Branch " & " " & strAgentName & " " & " Kindly Add As SubBranch in the Respective Branch"
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(msgnew, objTdll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", strParam, "")
                            arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"), "")
                        arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    Return arrRetVal
                ' The MC save leaves the agent table untouched. It only stages the changed dataset
                ' in the queue, which the "A" branch later applies.
                Case "MC"
                    StrDispFld = strUsrID
                    strTxnData = strXml
                    strTxnData = "<MAINTAG>" & strTxnData & "</MAINTAG>"
                    arrRetVal = objDAL.FnSAM_sChkBrid(strUnqID, strTxnData)
                    If (arrRetVal(0) = "-1") Then
                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.tduDatabaseUpdate)
                        ' FnChkApprv returning "0" stops the save with E001 before any queue
                        ' write.
                        arrRetVal = objApprval.FnChkApprv(strUnqID, strMnuID)
                        If (arrRetVal(0) = "0") Then
                            strTxnFlg = "Y"
                            objTxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            dsnTxnData = objTdll.FnDSToXML(dsOM)
                            arrUnAuth = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If (arrRetVal(0) = "0") Then
                                strTxnFlg = "Y"
                            End If
                            ' A "0" from the fetch means no pending entry exists for the key, so a
                            ' new entry is inserted, with the same parent-menu handling as NC. Any
                            ' other status updates the existing entry instead of inserting a
                            ' second one.
                            If (arrUnAuth(0) = "0") Then
                                If Not _ParentMnuId = "" Then
                                    arrRetVal = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                    If (arrRetVal(0) = "0") Then
                                        arrRetVal = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                        ' In this branch a status of "0" from a queue call is what
                                        ' marks the rollback. NC instead flags anything other than
                                        ' "-1".
                                        If (arrRetVal(0) = "0") Then
                                            strTxnFlg = "Y"
                                        End If
                                        If (arrRetVal(0) = "-1") Then
                                            arrRetVal = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, dsnTxnData)
                                            If (arrRetVal(0) = "0") Then
                                                strTxnFlg = "Y"
                                            End If
                                        End If
                                    Else
                                        arrRetVal = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, dsnTxnData)
                                        If (arrRetVal(0) = "0") Then
                                            strTxnFlg = "Y"
                                        End If
                                    End If
                                Else
                                    arrRetVal = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, dsnTxnData)
                                    If (arrRetVal(0) = "0") Then
                                        strTxnFlg = "Y"
                                    End If
                                End If
                            Else
                                arrRetVal = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, dsnTxnData, strUsrID, strLogDt)
                                If (arrRetVal(0) = "0") Then
                                    strTxnFlg = "Y"
                                End If
                            End If

                            ' The P001 or E001 message shown to the user depends on whether any
                            ' queue write above marked the rollback.
                            If (strTxnFlg <> "Y") Then
                                ' Success forces slot 0 to "-1". On the E001 branch slot 0 keeps
                                ' the failing call's status.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                                arrRetVal(1) = StrErrMsg
                                arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                arrRetVal(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                                arrRetVal(1) = StrErrMsg
                                arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            ' Commit or rollback happens after the message is built. An exception
                            ' raised here goes to the Catch, which rolls back again.
                            If (strTxnFlg = "Y") Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                            End If
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"), "")
                        arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    Return arrRetVal

                ' FnApprove codes: "1" applies the queued data; "2" gives P014 with status "-1"
                ' and nothing applied; "3", "4" and "5" give P007, V040 and P008. Every code other
                ' than "1" and "2" flags rollback, and a code outside 1 to 5 also leaves strMsgId
                ' unset.
                Case "A"


                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.tduDatabaseUpdate)
                    arrRetVal = objApprval.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                    If (arrRetVal(0) <> "1" And arrRetVal(0) <> "2") Then
                        strTxnFlg = "Y"
                    End If

                    If (arrRetVal(0) = "1") Then
                        Dim dsTemp, dsVal As New DataSet
                        ' Decoded twice, as in the "U" fetch. dsOM is replaced with a copy of the
                        ' queued dataset, so both the update and the reply use the approved data
                        ' rather than the screen's.
                        dsTemp = objTdll.FnXMLToDS(arrRetVal(1), "")
                        dsVal = objTdll.FnXMLToDS(dsTemp.Tables(0).Rows(0)(0), "")
                        dsOM = dsVal.Copy
                        strTxnData = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strTxnData = "<MAINTAG>" & strTxnData & "</MAINTAG>"
                        ' The same DAL call serves reject. It receives strOPRTN ("A" here, "R"
                        ' there) together with strTxnData, here rebuilt from the approved dsOM.
                        arrRetVal = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strTxnData, strOPRTN)
                        ' A failed update flags rollback, but the queue delete still runs. The
                        ' combined outcome is settled at the message step.
                        If (arrRetVal(0) = "0") Then
                            strTxnFlg = "Y"
                        End If
                        ' Removes the pending entry in the same transaction as the update, so a
                        ' rollback undoes both.
                        arrRetVal = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If (arrRetVal(0) = "0") Then
                            strTxnFlg = "Y"
                        End If
                        ' In a single-line If, every statement after Else belongs to Else. So P003
                        ' is chosen only when the delete returns "-1" and nothing was flagged;
                        ' otherwise slot 0 becomes "0" and E001 is chosen.
                        If (arrRetVal(0) = "-1" And strTxnFlg <> "Y") Then strMsgId = "P003" Else arrRetVal(0) = "0" : strMsgId = "E001"
                    Else
                        If (arrRetVal(0) = "2") Then
                            strMsgId = "P014"
                            arrRetVal(0) = "-1"
                        Else
                            If (arrRetVal(0) = "3") Then
                                strMsgId = "P007"
                            Else
                                If (arrRetVal(0) = "4") Then
                                    strMsgId = "V040"
                                Else
                                    If (arrRetVal(0) = "5") Then
                                        strMsgId = "P008"
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Only E001 is sent with type "ERROR"; every other code, V040 included, is
                    ' sent as "Process".
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgId, IIf(strMsgId = "E001", "ERROR", "Process"), objTdll.FNReadResource(strMsgId, strLang, "MSG"), "")
                    If (strTxnFlg = "Y") Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' After code "1" the reply carries the approved data; for the other codes it
                    ' carries the screen data.
                    arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return arrRetVal

                ' The reject and the DAL update share one transaction. The update receives "R" and
                ' the screen XML wrapped in MAINTAG.
                Case "R"
                    strTxnData = strXml
                    strTxnData = "<MAINTAG>" & strTxnData & "</MAINTAG>"

                    objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.tduDatabaseUpdate)
                    arrRetVal = objApprval.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If (arrRetVal(0) = "0") Then
                        strTxnFlg = "Y"
                    End If
                    arrRetVal = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strTxnData, strOPRTN)
                    If (arrRetVal(0) = "0") Then
                        strTxnFlg = "Y"
                    End If
                    ' Slot 0 here comes from the DAL update, while a failed reject is caught only
                    ' through the flag. Either failure gives E001 with status "0"; otherwise the
                    ' code gives P004.
                    If (arrRetVal(0) = "-1" And strTxnFlg <> "Y") Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                        arrRetVal(1) = StrErrMsg
                        arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrRetVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        arrRetVal(1) = StrErrMsg
                        arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    If (strTxnFlg = "Y") Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    Return arrRetVal
            End Select
        Catch Ex As Exception
            ' On an exception this rolls back and closes. The Finally then calls
            ' FuncCloseConnection a second time with the same key.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Performs no delete. It reparses and echoes the screen XML with status "-1". Because strUnqID
    ''' is not rebuilt here, the Finally closes whatever key the instance built last.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrRet(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            arrRet(0) = "-1"
            arrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrRet
        Catch Ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)

            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Ignores Ctrl and EventName. It parses the XML and echoes it with status "-1", without
    ''' opening a connection.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds, TDS As New DataSet
            Dim RtnStr(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            RtnStr(0) = "-1"
            RtnStr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return RtnStr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Starts from a fresh dataset and seeds the agent row's BrID from the session entity, so a new
    ''' screen opens on the user's branch.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRetVal(2) As String

            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            StrRetVal(0) = "-1"
            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return StrRetVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds strUnqID from only the three values it needs. It returns the list dataset for the
    ''' given purpose, not the screen XML, and passes empty selected and rejected collections. dsOM
    ''' is left holding the list result.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            Dim ListSelected As Collection
            Dim ListRejected As Collection
            dsOM = New DataSet
            ListSelected = New Collection
            ListRejected = New Collection
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID & strUsrID & strLogDt


            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ListSelected, ListRejected)
            Return (objTdll.FnDSToXML(dsOM))
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns the first Value from GetNextValue. When the reply has no rows, control falls past
    ''' the If and the untyped function returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String)
        Try
            Dim dsNxtVal, tds As New DataSet
            Dim StrNxtVal As String
            Dim objSeqGen As DAComCon_SeqCreator = Me.objSeqGen
            tds = objTdll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, StrBrid), "")
            If (tds.Tables(0).Rows.Count > 0) Then
                StrNxtVal = CType(tds.Tables(0).Rows(0)("Value"), String)
                Return StrNxtVal
            End If
            ' Clears only the local alias; the field Me.objSeqGen is unaffected. This line is also
            ' skipped whenever a value is returned.
            objSeqGen = Nothing
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Writes one control-state row (enable, visible, read-only, row hide, clear, focus) into
    ''' TBLOMTASK. Without IsNewDataRow the last row is overwritten. An empty table then gives index
    ''' -1, which throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                  ByVal CtlID As String, _
                  Optional ByVal yRnEnable As Char = Nothing, _
                  Optional ByVal yRnVisible As Char = Nothing, _
                  Optional ByVal yRnReadOnly As Char = Nothing, _
                  Optional ByVal yRnRowHide As Char = Nothing, _
                  Optional ByVal yRnClearCtl As Char = Nothing, _
                  Optional ByVal FocusToCtlID As String = Nothing, _
                  Optional ByVal IsNewDataRow As Boolean = False)         'To avoid overwrite of data when its called mutiple time and for first row alone with some information it should be overwrite and later the data should be added as new row
        Try

            Dim i As Integer
            Dim newrow As DataRow

            i = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                ' i now equals Rows.Count, so the check holds and a row is appended on every
                ' IsNewDataRow call. Example: with 1 row, i becomes 1 and row 1 is added and
                ' filled.
                i = i + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                    newrow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(newrow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(i)("CTLID") = CtlID

            ' An omitted Char optional equals ChrW(0), so each omitted flag is stored as an empty
            ' string rather than left over from a previous write.
            If yRnEnable <> ChrW(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ENABLE") = ""
            End If
            If yRnVisible <> ChrW(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("VISIBLE") = ""
            End If
            If yRnReadOnly <> ChrW(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("READONLY") = ""
            End If
            If yRnRowHide <> ChrW(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> ChrW(0) Then
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("CLEARCTL") = ""
            End If
            ' VB compares Nothing with a String as "", so an empty FocusToCtlID also stores "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(i)("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and fills it on every row. An empty
    ''' ItmVal leaves the cells null. A name already present raises DuplicateNameException, which is
    ''' rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim INT_CNT1, INT_CNT2 As Integer

            For INT_CNT1 = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then DSet.Tables(0).Rows(INT_CNT1)(ItmName) = ItmVal.ToString
            Next
        Catch
            Throw
        End Try


    End Function
End Class

End Namespace
