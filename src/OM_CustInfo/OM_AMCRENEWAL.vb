Imports TTDataAccess.FRW.TTDataAccess
Imports DAL_Reports
Imports OM_Reports
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo

Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.WELNONOGEN
Imports WELNONO.BRValidation
Imports WELNONO.DAL_WELNONO

Namespace OM_CustInfo
Public Class OM_AMCRENEWAL

#Region "Declarations"
    ''' <summary>
    ''' Supplies the connection string that FnAssgnEvToStr stores in strconn; objBConfg further down
    ''' is a second CBS_Config that FnSetDraft, FnDeleteFrmDB and FnCallFrmUIEvent read the same
    ''' way.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config
    ''' <summary>
    ''' Receives ScrXmlSchema and ScrXmlCaption just before the modify, fetch and view data calls,
    ''' so it always sees the schema of the screen currently being processed.
    ''' </summary>
    Dim objBL As New BL_CustInfo.clsBL_AMCSERVIVE
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Data layer for the renewal records; it runs the validation selects, inserts, modifications
    ''' and deletes, all within the connection opened under strUnqID.
    ''' </summary>
    Dim objdal As New ClsDAL_AMCRENEWAL
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' objTDll and objTheDll are two StrManip instances used interchangeably for DataSet-to-XML
    ''' conversion, XML-to-DataSet parsing and localized message lookup through FNReadResource.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage

    ''' <summary>
    ''' Connections and transactions are keyed by the strUnqID string, so every FuncCreateConnection
    ''' must be matched by a FuncCloseConnection with the same key; the public methods do this in
    ''' their Finally blocks.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objsys As New clsWELNONO
    ''' <summary>
    ''' Sequence generator, used only by FnSeqNoGen.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' Handles the queue of unauthorized (pending approval) records: insert, update, approve, fetch
    ''' and delete, each addressed by menu id plus the BrId|PrdID|AcctID key in strScrMnVal.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_Address
    Dim objBRVld As New ClsBRValidation
    Dim strTempLink As String
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Event variables (user, menu, branch, date-time, operation tag, language) parsed out of the
    ''' incoming XML by FuncGetXMLString and read back with FnRtnEntColValue; every response is
    ''' rebuilt from this same array by FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection

    Dim _ParentMnuId As String
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String

    Dim _ParentScrId As String
    ''' <summary>
    ''' Per-request state shared between methods; each public entry point overwrites these fields
    ''' from the current XML, so calls running at the same time on one instance would mix their
    ''' values.
    ''' </summary>
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strchecksum As String
    Dim StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN, strUnqID As String
    Dim strScrMnVal, strMsgID As String
    Dim StrFldNm, StrtblNm, mode As String
    Dim strconn As String
    Dim strPrdId, StrDispFld, strSellerCode As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim strNameOfSecurity, StrAcctID, StrDateOfIssue, StrDateOfPurchase, strPeriodInDays, StrPeriodInMonths As String
    Dim StrPeriodInYears, StrNoOfUnits, StrFaceValue, StrPrice, StrAmtOfInvestment, StrTxnDate, StrInterestParameters As String
    Dim StrROI, StrDateOfMaturity, Strintparameters, strNameOftheInstitution, strIssuingInstitution As String
    Dim tranmode1, tranmode2 As Boolean
    Dim StrAssetDesc, StrQty, StrPriceForQty, StrTotalPrice, StrVendorID, StrAMCPeriod, StrAMCStartDt As String
    ''' <summary>
    ''' dsRtn holds the screen data parsed from the incoming XML and is what FuncSetXMLString
    ''' serialises back to the caller at the end of most methods.
    ''' </summary>
    Private dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn, dsOM As New DataSet
    Dim strTxnFlg As String
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Result arrays follow a three-slot convention: index 0 holds a status code and index 1 holds
    ''' XML (a message or data), with index 2 spare.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is the row index FnAssignToDS writes to when the column already exists.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal, stropbrid, strUsrID, strDtTime As String
#End Region

    ''' <summary>
    ''' Builds the first response for the screen: it parses the XML, stamps the user's branch into
    ''' the data and returns status "-1" with the reserialised XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim InitDataset As New DataSet
            Dim arrSend(2) As String
            InitDataset.DataSetName = "DETAIL"
            ' Must run first, because it fills ColnEntVar and the cached event fields that the
            ' following lines read.
            FnAssgnEvToStr(strXml, ColnEntVar, InitDataset)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The event's evBrId replaces whatever BrId the incoming data carried, so the screen
            ' opens on the logged-in branch.
            dsRtn.Tables(0).Rows(0).Item("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' "-1" is the success status that callers of this class test for in slot 0.
            arrSend(0) = "-1"
            arrSend(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return arrSend
        Catch
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request XML into DS and ColnEntVar, then caches the event values (menu, user,
    ''' date-time, language, operation tag, branch, screen) and the connection string in class
    ''' fields. Every other method relies on these fields, so this runs at the start of each
    ''' request. It parses into the ColnEntVar field rather than the Coln parameter, and callers
    ''' pass ColnEntVar for that argument.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = (objBbkConfig.GetCnStr)
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The transaction key is user + menu + date-time with every space removed; for user
            ' "U01", menu "M10" and date-time "12:30 45" it becomes "U01M1012:3045".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the renewal according to the operation tag: NC/GC create (GC also clears a draft), MC
    ''' modify, R reject, NF save as draft, A approve. StrCommitFld carries the commit decision into
    ''' the Finally block, where "-1" commits and any other value rolls back; the connection is
    ''' closed there on every path, early returns included. It returns the status array with the
    ''' response XML in slot 1.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim strPrmMsgID As String
            Dim strPrmMsgDesc As String
            Dim StrArray(2) As String
            Dim StrAcctID As String
            Dim uds, rds, rdsold, uds1 As New DataSet
            Dim strFromDate As String = "0"
            ' Starts as "-1" (commit); any failing step below sets it to "0", and the Finally
            ' block rolls back when that happens.
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Each read assumes the first table has at least one row holding these columns; a
            ' missing row or column throws and leads to a rollback.
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrAssetDesc = dsRtn.Tables(0).Rows(0).Item("AssetDesc")
            StrQty = dsRtn.Tables(0).Rows(0).Item("Qty")
            StrPriceForQty = dsRtn.Tables(0).Rows(0).Item("PricePerQty")
            StrTotalPrice = dsRtn.Tables(0).Rows(0).Item("TotalPrice")
            StrVendorID = dsRtn.Tables(0).Rows(0).Item("VendorID")
            StrAMCPeriod = dsRtn.Tables(0).Rows(0).Item("AMCPeriod")
            StrAMCStartDt = dsRtn.Tables(0).Rows(0).Item("AMCStartDt")
            ' Primary key of a saved draft; it is empty when the screen did not start from a
            ' draft, and the GC branch uses it to delete the draft.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Record key used by the unauthorized-queue calls, e.g. BrId "001", PrdID "P01",
            ' AcctID "A100" give "001|P01|A100".
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AcctID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("BrId")
            ' Opens the keyed connection; the transaction itself begins inside the branches that
            ' need one.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' NC and GC both create a new record, and GC additionally removes the draft it came
            ' from.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                Dim STRXML1 As String
                STRXML1 = strXml
                ' Business-rule validation expects the request wrapped in a single MAINTAG root
                ' element.
                STRXML1 = "<MAINTAG>" + STRXML1 + "</MAINTAG>"
                ' A result of "0" aborts the request: a fixed P020 message is returned, the
                ' transaction is rolled back and the connection closed before returning.
                strLclRet = objBRVld.FnBrValidation(StrMnuId, STRXML1, strOPRTN, strUnqID, strlang, AllowOverride, ScrXmlCaption, strCrtdDtTime, strCrtdBy)
                If strLclRet(0) = "0" Then
                    StrCommitFld = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>" & "AMC DATE SHOULD BE GREATER THAN GURANTEE EXPIRY DATE" & "</MSGVALUE></Process></ERRMSG>"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    objtxn.FuncRollbackTransaction(strUnqID)
                    objtxn.FuncCloseConnection(strUnqID)
                    Return strLclRet
                End If
                Dim strAcctYN, strAcctFlag, intI As String
                strAcctYN = "Y"
                ' Creates the record; strAcctFlag and intI are passed without values of their own.
                strLclRet = objdal.FuncFAM_sDepreCreation1(strUnqID, strXml, AllowOverride, strlang, strAcctFlag, intI, strOPRTN)
                ' Any status other than "-1" from the insert switches the request to rollback; on
                ' success the returned message becomes strerrmsg.
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                Else
                    StrCommitFld = "-1"
                    strerrmsg = strLclRet(1)
                End If
                ' The record is queued for approval only when the insert succeeded, and a failure
                ' to queue it also marks the request for rollback.
                If StrCommitFld = "-1" Then
                    StrArray = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strXml)
                    If StrArray(0) <> "-1" Then StrCommitFld = "0"
                End If
                ' The current screen data is stored with the queued entry so an approver sees what
                ' was entered.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                If StrRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                ' After the record is created from a draft, the draft row is deleted; a failure
                ' there marks rollback and appends P027.
                If strOPRTN = "GC" Then
                    strLclRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P027", "validation", objTheDll.FNReadResource("P027", strlang, "MSG"))
                    End If
                End If
                ' Covers the case where a later step (queueing, or deleting the draft) failed
                ' while strLclRet still reports success: the status is forced to "0" and the
                ' message is replaced by E001.
                If StrCommitFld = "0" And strLclRet(0) = "-1" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                End If
            ElseIf strOPRTN = "MC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                Dim STRXML1 As String
                STRXML1 = strXml
                STRXML1 = "<MAINTAG>" + STRXML1 + "</MAINTAG>"
                strLclRet = objBRVld.FnBrValidation(StrMnuId, STRXML1, strOPRTN, strUnqID, strlang, AllowOverride, ScrXmlCaption, strCrtdDtTime, strCrtdBy)
                If strLclRet(0) = "0" Then
                    StrCommitFld = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>" & "AMC DATE SHOULD BE GREATER THAN GURANTEE EXPIRY DATE" & "</MSGVALUE></Process></ERRMSG>"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    objtxn.FuncRollbackTransaction(strUnqID)
                    objtxn.FuncCloseConnection(strUnqID)
                    Return strLclRet
                End If
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The full dsRtn XML goes to the modification call, together with the user and
                ' date-time for the audit fields.
                strLclRet = objdal.FuncHO_sMasterModification(strUnqID, strCrtdBy, strDtTime, dsRtn.GetXml, strerrmsg, _ScrXmlSchema)
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                ' "-1" from the modification means success (P001 message); anything else sets E001
                ' and StrCommitFld "0" so the Finally rolls back.
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrCommitFld = "0"
                    strLclRet(0) = "0"
                End If
            ElseIf strOPRTN = "R" Then
                Dim strXmltoDb, strAcctYN, strNew, intI As String
                strXmltoDb = objTDll.FnDSToXML(dsRtn)
                ' Here a "0" from the data call is the failure case, which rolls back with E001.
                strLclRet = objdal.FuncFAM_sPurchaseAPP1(strUnqID, strXml, StrBrId, strPrdId, StrAcctID, AllowOverride, strAcctYN, strNew, strOPRTN, "")
                If strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    ' On success the pending entry is removed from the unauthorized queue before
                    ' the commit, and P004 is appended.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "NF" Then
                ' Save-as-draft is handled entirely by FnSetDraft, which opens and closes its own
                ' transaction.
                strLclRet = FnSetDraft(strXml)
            ElseIf strOPRTN = "A" Then
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                strtxnflag = "Y"
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                If strAppRet(0) = "1" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim strXmltoDb, strAcctYN, strNew, intI As String
                strAcctYN = "N"
                strNew = "Y"
                ' Inserts the approved record with strAcctYN "N" and strNew "Y".
                strLclRet = objdal.FuncFAM_sINSDepreCreation(strUnqID, strXml, StrBrId, strPrdId, StrAcctID, AllowOverride, strAcctYN, strNew, strOPRTN, "")
                ' On success the queue entry is deleted, P003 is appended and the transaction
                ' committed; otherwise E001 is appended and it is rolled back.
                If strLclRet(0) = "-1" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            ElseIf strAppRet(0) = "2" Then
                strMsgID = "P014"
            ElseIf strAppRet(0) = "3" Then
                strMsgID = "P007"
                StrCommitFld = "0"
            ElseIf strAppRet(0) = "4" Then
                strMsgID = "V040"
            ElseIf strAppRet(0) = "5" Then
                strMsgID = "P008"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"))
            End If
            End If
            ' Every branch that did not return early ends here, with its message XML placed in
            ' slot 1 of strLclRet.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Marks rollback so the Finally block undoes any partial writes before the exception
            ' propagates.
            StrCommitFld = "0"
            Throw
        Finally
            ' Runs after every return and every exception, so StrCommitFld alone decides the final
            ' commit or rollback.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Stores the current screen data as a draft in its own transaction: with no HDU_PK_ID a new
    ''' draft is inserted, otherwise the existing draft with that key is updated. It returns the
    ''' draft call's status with the response XML in slot 1.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim strArrTmp() As String = New String(2) {}

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strconn = objBConfg.GetCnStr()

            ' Opens the connection under the shared strUnqID key; the Finally below closes it.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
            ' strTxnFlg records that a transaction is open, so the Catch block rolls back only in
            ' that case.
            strTxnFlg = "Y"

            With objdraft
                ' An empty key means this screen was not loaded from a draft; FnFetchFrmDB's "G"
                ' path fills the key in when a draft is reopened, so saving again updates that
                ' draft.
                If dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                    strArrTmp = .FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                Else
                    strArrTmp = .FnUpdateDraft(strUnqID, dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                End If
            End With

            ' "0" from the draft call means failure: roll back and append P026, otherwise commit
            ' and append P005.
            If strArrTmp(0) = "0" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "Process", objTDll.FNReadResource("P026", strlang, "MSG"))
            Else
                objtxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "Process", objTDll.FNReadResource("P005", strlang, "MSG"))
            End If

            strArrTmp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strArrTmp

        Catch
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Collects child-approval errors into the caller's strLclRet array, which is passed ByRef and
    ''' changed in place. It reads branch, product and account from the CUS_tCusMst and
    ''' CUS_tShrAcctMst tables of ds, so those tables must each have a first row.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dsChkChildApprovalData As DataSet
            Dim RowCount, IntVald As Integer
            Dim strScrDt, StrAcctID As String
            Dim strArrTmp() As String = New String(2) {}
            Dim strMsgParam As String
            strScrDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            StrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            ' A prior failure in strLclRet carries its message forward as the start of strerrmsg.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsChkChildApprovalData = New DataSet
            If strArrTmp(0) = "0" Then
                dsChkChildApprovalData = objTDll.FnXMLToDS(strArrTmp(1), "")
                RowCount = dsChkChildApprovalData.Tables(0).Rows.Count - 1

                ' Each error row's ERRORNO is looked up as a localized message, its VALUE is
                ' substituted as the message parameters, and the result is appended under the
                ' ERROR type; slot 1 ends up holding the combined message.
                For IntVald = 0 To RowCount
                    strLclRet(0) = strArrTmp(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChkChildApprovalData.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                    strMsgParam = clsXMLMessage.FnAssgnMsgParam(dsChkChildApprovalData.Tables(0).Rows(IntVald)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChkChildApprovalData.Tables(0).Rows(IntVald)("ERRORNO"), "ERROR", strMsgParam)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to the operation tag: M for modify, G for draft, V for
    ''' view, N for renewal details and U for an unauthorized entry. The fetched values are copied
    ''' into dsRtn, and status "-1" goes back with the serialised XML; the modify and view guards
    ''' return "0" with a P020 message instead. The connection is closed in the Finally block.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim objDALMsgXML As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Rebuilt from the cached fields with "+", without the space stripping FnAssgnEvToStr
            ' applies.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrAssetDesc = dsRtn.Tables(0).Rows(0).Item("AssetDesc")
            StrQty = dsRtn.Tables(0).Rows(0).Item("Qty")
            StrPriceForQty = dsRtn.Tables(0).Rows(0).Item("PricePerQty")
            StrTotalPrice = dsRtn.Tables(0).Rows(0).Item("TotalPrice")
            StrVendorID = dsRtn.Tables(0).Rows(0).Item("VendorID")
            StrAMCPeriod = dsRtn.Tables(0).Rows(0).Item("AMCPeriod")
            StrAMCStartDt = dsRtn.Tables(0).Rows(0).Item("AMCStartDt")
            strTblName = dsRtn.Tables(0).TableName
            ' The display field is read from the TBLCONTROL table, which the M and V paths also
            ' write into.
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AcctID")
            ' strconn comes from the FnAssgnEvToStr call above, so that call must happen first.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Modify: loads the stored record and refuses accounts whose status is "L" or "Y"
            ' before copying values into the screen.
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet = objdal.FuncHO_sSelLoan(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                Dim strSelectDs As New DataSet
                strSelectDs = objTDll.FnXMLToDS(StrRet(1), "")
                ' Both refusals return slot 0 "0" with a fixed P020 message; the commit there only
                ' ends the work on the connection.
                If strSelectDs.Tables(0).Rows(0).Item("AcctStat") = "L" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Account Not Available</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                ElseIf strSelectDs.Tables(0).Rows(0).Item("AcctStat") = "Y" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved Records Cannot be Modified</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else
                    ' Copies the stored values into TBLCONTROL; source PriceForQty feeds screen
                    ' PricePerQty and PartsIncludesInAMC feeds PartsAMC, and every other column
                    ' keeps its name.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AssetDesc") = strSelectDs.Tables(0).Rows(0).Item("AssetDesc")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Qty") = strSelectDs.Tables(0).Rows(0).Item("Qty")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PricePerQty") = strSelectDs.Tables(0).Rows(0).Item("PriceForQty")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("TotalPrice") = strSelectDs.Tables(0).Rows(0).Item("TotalPrice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("VendorID") = strSelectDs.Tables(0).Rows(0).Item("VendorID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCPeriod") = strSelectDs.Tables(0).Rows(0).Item("AMCPeriod")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCStartDt") = strSelectDs.Tables(0).Rows(0).Item("AMCStartDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCEndDt") = strSelectDs.Tables(0).Rows(0).Item("AMCEndDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ContractDt") = strSelectDs.Tables(0).Rows(0).Item("ContractDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Comprehensive") = strSelectDs.Tables(0).Rows(0).Item("Comprehensive")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PartsAMC") = strSelectDs.Tables(0).Rows(0).Item("PartsIncludesInAMC")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCAmount") = strSelectDs.Tables(0).Rows(0).Item("AMCAmount")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = strSelectDs.Tables(0).Rows(0).Item("Remarks")
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "G" Then
                Dim dsDraft, dsDataLevel As New DataSet
                Dim strDraftXmlData() As String
                strDraftXmlData = objdraft.FnGetDraft(strUnqID, strPKID)
                dsDraft = objTheDll.FnXMLToDS(strDraftXmlData(1), "")
                dsDataLevel = objTheDll.FnXMLToDS(dsDraft.Tables(0).Rows(0).Item(0), "")
                ' Writes the draft key back into the reloaded data so that a later draft save
                ' takes the update path in FnSetDraft rather than inserting a second draft.
                dsDataLevel.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDataLevel, strerrmsg)
                ' Returns straight away, skipping the evTaskName change that the other paths make.
                StrRet(0) = -1
                Return StrRet
            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet = objdal.FuncHO_sSelLoanView(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                Dim strSelectDs As New DataSet
                strSelectDs = objTDll.FnXMLToDS(StrRet(1), "")
                If strSelectDs.Tables(0).Rows(0).Item("Approve") = "N" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UnApproved Records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AssetDesc") = strSelectDs.Tables(0).Rows(0).Item("AssetDesc")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Qty") = strSelectDs.Tables(0).Rows(0).Item("Qty")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PricePerQty") = strSelectDs.Tables(0).Rows(0).Item("PriceForQty")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("TotalPrice") = strSelectDs.Tables(0).Rows(0).Item("TotalPrice")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("VendorID") = strSelectDs.Tables(0).Rows(0).Item("VendorID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCPeriod") = strSelectDs.Tables(0).Rows(0).Item("AMCPeriod")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCStartDt") = strSelectDs.Tables(0).Rows(0).Item("AMCStartDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCEndDt") = strSelectDs.Tables(0).Rows(0).Item("AMCEndDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ContractDt") = strSelectDs.Tables(0).Rows(0).Item("ContractDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Comprehensive") = strSelectDs.Tables(0).Rows(0).Item("Comprehensive")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("PartsAMC") = strSelectDs.Tables(0).Rows(0).Item("PartsIncludesInAMC")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AMCAmount") = strSelectDs.Tables(0).Rows(0).Item("AMCAmount")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("Remarks") = strSelectDs.Tables(0).Rows(0).Item("Remarks")
                    StrRet(0) = "-1"
                End If

            ElseIf strOPRTN = "N" Then
                ' Renewal prefill: only description, quantity, unit price and total are copied,
                ' from the table named "table" in the result.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet = objdal.FuncFAM_sSelRenewalDetails(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                dsRtn.Tables(0).Rows(0)("AssetDesc") = dsAdd.Tables("table").Rows(0)("AssetDesc")
                dsRtn.Tables(0).Rows(0)("Qty") = dsAdd.Tables("table").Rows(0)("Qty")
                dsRtn.Tables(0).Rows(0)("PricePerQty") = dsAdd.Tables("table").Rows(0)("PriceForQty")
                dsRtn.Tables(0).Rows(0)("TotalPrice") = dsAdd.Tables("table").Rows(0)("TotalPrice")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                ' dsRtn is replaced by the stored data, so what is returned is what was queued
                ' rather than what was posted.
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                ' Passes the event collection so the record-status details for this key are set on
                ' ColnEntVar before it is serialised.
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                Dim dsGetAdd As New DataSet
                StrRet(0) = "-1"
            End If
            ' Sets the task name the response carries, on every path that reaches this line.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a renewal record that has not yet been approved, together with its
    ''' unauthorized-queue entry, in one transaction. It reads the event values itself instead of
    ''' calling FnAssgnEvToStr, and returns "-1" on success or "0" with a message.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strLogDt, strDtTime As String
            Dim StrRtn() As String = New String(2) {}
            Dim strScrMnVal, strPKField, strtblnm As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' objBSyGen is another clsWELNONOGEN instance; it reads the same event collection as
            ' objWELNONOGEN.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' This key also concatenates without removing spaces.
            strUnqID = strUsrID + StrMnuId + strDtTime
            strconn = (objBConfg.GetCnStr)
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AcctID")
            ' Parses the request again into ds and reserialises it; the delete below works from
            ' the key values in dsRtn.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strtblnm = "INT_tAcctMst"
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrRtn = objdal.FuncFAM_sSELPurchase1(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
            DsSel = New DataSet
            DsSel = objTDll.FnXMLToDS(StrRtn(1), "")
            ' An approved record is never deleted: the method returns "0" with a P020 message
            ' before any delete runs.
            If DsSel.Tables(0).Rows(0).Item("Approve") = "Y" Then
                StrRtn(0) = "0"
                strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"
                objtxn.FuncCommitTransaction(strUnqID)
                StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                StrRtn(0) = "0"
                Return StrRtn
            End If
            strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, strPrdId, StrAcctID)
            ' For FnDeleteVendor a "-1" result is taken as the failure case: E001 is appended and
            ' the transaction rolled back.
            If strLclRet(0) = "-1" Then
                StrRtn(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                ' On success the matching queue entry is removed in the same transaction before
                ' the commit, and P002 is appended.
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                StrRtn(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRtn
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim SellerDet As New DataSet
            Dim StrSelChkLstItems() As String
            If StrSelChkLstItems(0) = "-1" Then
                SellerDet = objTheDll.FnXMLToDS(StrSelChkLstItems(1), "")
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If
            ds.Tables("FAM_tMasterCreation").Rows(0).Item("DSellerCode") = SellerDet.Tables(0).Rows(0).Item("SellerCode")
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ColmnNames As New Collection
            Dim ColmnVal As New Collection
            Dim DsExctxt As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            ' Uses the connection string and key cached by the FnAssgnEvToStr call just before.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' A missing PrdID column leaves strPrdId at whatever an earlier call on this
                ' instance stored there.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        ' A null PrdID or an empty table falls back to the literal "Manual".
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Names and values are added to parallel collections, so the order in which they
                ' are added must match.
                ColmnNames.Add("@P_PrdID")
                ColmnVal.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColmnVal, ColmnNames)
            Return objTDll.FnDSToXML(DsObj)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a UI event round trip: it parses the request, refreshes the event fields, opens and
    ''' closes a keyed connection, and returns "-1" with the data serialised back unchanged.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim DsFnCallFrmUIEvent, DsTempData, DsRtnData, dsAddAttribs As New DataSet
            Dim arrRtn(2) As String
            Dim dsCalc, DsAsst As New DataSet
            Dim arrGetInsEduData(2) As String
            Dim DsBrk As New DataSet
            Dim DsDeleteDetItem As DataSet
            Dim RetValidate() As String
            Dim Strphno, strscrnmval, strscrdt, strreqid, strstat, strYesNo As String
            Dim strdatatables, strval, strAddXml, strAccCode, strPrdId As String
            Dim strTmpDateTime, s As String
            Dim strMbrId, straccStat, strMbrAddrPrdCat As String
            Dim strUsrID, strScrID, strlogdt, strdatetime, strbusnsdt, strlng As String
            ' Presets the shared status so a later method reading strLclRet starts from success.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            ReDim RetValidate(2)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlogdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strdatetime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strbusnsdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Key built from user, menu and date-time without space stripping, as in
            ' FnDeleteFrmDB.
            strUnqID = strUsrID + StrMnuId + strdatetime
            strconn = (objBConfg.GetCnStr)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            RetValidate(0) = "-1"
            RetValidate(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return RetValidate

        Catch
            ' Closes the connection before rethrowing; the Finally block then closes it again
            ' under the same key.
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Sets screen control states for the family and dependent fields through FnTaskGroup. The
    ''' strmode value picks read-only or editable and strCons picks between the "I" layout and any
    ''' other; AM additionally sets TXTConstCode and TXTPrdID.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnOnTmHaltReason As Boolean
            blnOnTmHaltReason = False
            ' "U" and "H" are both treated as read-only, so one branch below serves both.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' The AM settings are applied in addition to the read-only or editable settings below,
            ' not instead of them.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            If strmode <> "ReadOnly" Then
                ' Editable with "I": the controls are enabled and visible, not read-only and not
                ' row-hidden.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                Else
                    ' Editable with any other strCons value: the controls are disabled and
                    ' invisible and their rows are hidden.
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                End If
            Else
                ' Read-only with "I": the controls stay visible but are disabled and read-only.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                Else
                    ' Read-only with any other value: the controls are read-only and their rows
                    ' are hidden.
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Schema used by every FuncGetXMLString parse in this class and passed on to the data objects,
    ''' so it must be set before any request method is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    ''' <summary>
    ''' Caption passed to business-rule validation and to objBL.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose, creating the sequence on first use.
    ''' The result is the Value column of the first row of the XML the generator returns.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strReturn, strVal As String
            With objseq
                strReturn = .GetCurrentValue(strUnqID, Purpose, "")
                ' An empty current value means the sequence does not exist yet; it is initialised
                ' and its first value is taken with the given prefix and suffix.
                If strReturn = "" Then   'if returns null Ceq is noneed to initilize sequence propetier
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(strVal, "").Tables(0).Rows(0).Item("Value")
                End If
                ' For an existing sequence the location is passed, and the prefix and suffix are
                ' not.
                strVal = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(strVal, "").Tables(0).Rows(0).Item("Value")
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The optional Char flags come in the order enable, visible, read-only, row-hide and
    ''' clear-control, which is the order Fntask's "y"/"n" arguments follow.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Stamps approval and audit columns onto the ITEMDET table of an address XML and returns it in
    ''' attribute format. The operation tag chooses the columns: NC/GC and A set approval state plus
    ''' the purpose, id and sub-id, MC sets the last-modified columns, and every tag gets
    ''' CRTDBY/CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim AddressDs As New DataSet
            Dim StrArrTmp() As String
            Dim Strxml2Db As String
            Dim tblAddrss As New DataTable
            StrArrTmp = New String(2) {}
            AddressDs = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' A "0" from FnChkApprv is treated as auto-approval: approved by "Auto" on the
                ' access date, approved, not rejected and not sent back for edit.
                StrArrTmp = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrArrTmp(0) = "0" Then
                    FnAssignToDS(AddressDs, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(AddressDs, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(AddressDs, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(AddressDs, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(AddressDs, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(AddressDs, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(AddressDs, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(AddressDs, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(AddressDs, "REJECT", "", "ITEMDET")
                    FnAssignToDS(AddressDs, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(AddressDs, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(AddressDs, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(AddressDs, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(AddressDs, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(AddressDs, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                StrArrTmp = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrArrTmp(0) = "0" Then
                    FnAssignToDS(AddressDs, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(AddressDs, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(AddressDs, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(AddressDs, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(AddressDs, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(AddressDs, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(AddressDs, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(AddressDs, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(AddressDs, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(AddressDs, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(AddressDs, "SUBID", SubID, "ITEMDET")
            End If

            ' The created-by and date are stamped after the tag-specific columns, whatever the
            ' operation tag.
            FnAssignToDS(AddressDs, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(AddressDs, "CRTDDT", AccessdDt, "ITEMDET")
            Strxml2Db = objTDll.FnXMLInAttrFrmt(AddressDs)
            Return Strxml2Db
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one string column on a table chosen by TblNumber (a table name, or "0" by default). A
    ''' missing column is added and filled on every row, while an existing column gets only the row
    ''' at index inti; an empty ItmVal writes nothing, so new cells stay DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            ' Columns.Contains is the check that keeps Add from throwing on a duplicate column
            ' name.
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then 'dont have col then add
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a string column to the first table and sets it on row 0 only; Columns.Add throws
    ''' DuplicateNameException if the column already exists, and a table with no rows fails on the
    ''' Rows(0) access.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Like FnAssignToDS, but an existing column is filled on every row rather than one. Empty
    ''' values are skipped, so a table with 3 rows and value "Y" gets "Y" in all 3 rows, while value
    ''' "" leaves them untouched.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim i As Integer
        Dim blnFnd As Boolean = False
        Try
            ' The name comparison here is an exact, case-sensitive string match.
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnFnd = True
                    Exit For
                End If
            Next
            If Not blnFnd Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If

            ' Runs whether or not the column was just added, so every row is overwritten with the
            ' same value.
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally

        End Try
    End Function

End Class

End Namespace
