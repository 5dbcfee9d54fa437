' Records the dividend received against a fund purchase and serves the screen that edits it. Each
' public entry point first calls FnAssgnEvToStr to parse the request XML and fill the shared class
' fields (connection string, user, menu, branch, language, operation tag and the unique key
' strUnqID). It then opens a connection under that key, calls the data access, approval or
' sequence objects, and closes the connection in its Finally block. Write paths commit when
' StrCommitFld is still "-1" and roll back otherwise. Results return as a string array holding a
' status in element 0 ("-1" for success) and the response XML from FuncSetXMLString in element 1.
' UI events also add TBLOMTASK rows through FnTaskGroup, which tell the client how to show each
' control.
#Region "Imports Directives"
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONOFRW
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTBaseBusObj
Imports WELNONOFRW.FRW.TTSCreator
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONO.DAL_WELNONO
#End Region


Namespace OM_CustInfo
''' <summary>
''' Per-request state lives in class fields rather than locals, so each public call must begin with
''' FnAssgnEvToStr, and helper methods read values left by the step before them in the same call.
''' </summary>
Public Class OM_DividendReceivedEntry
    'For Configuration
    Private objBbkConfig As New FRW.CBS_Config.CBS_Config
    'For Handling Validations
    Private objBL As New ClsBL_DividendReceivedEntry
    'Needed For the Draft Facility
    Private objdraft As New FRW.TTDraft.DAL_Draft
    'objdal Of data access layer.
    Private objdal As New clsDAL_DividendReceivedEntry
    Private objdalcom As New CUS.DAL.clsDAL_CusComFunctions
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll and objTheDll are separate StrManip instances used interchangeably for XML/DataSet
    ''' conversion and for reading localized message text.
    ''' </summary>
    Private objTDll As New StrManip
    Private objTheDll As New StrManip
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objsys As New DAL_WELNONO.clsWELNONO
    '*** SeQ
    Private objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized

    Private objBSGen As New WELNONOGEN.clsWELNONOGEN
    Private objadd As New DAL_Address

    'Class level Variables Declaration
    Private ColnEntVar() As Collection
    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Private strCrtdBy As String
    Private StrMnuId As String
    Private strerrmsg1 As String
    Private SelectedItems As String
    Private StrChrgId As String
    'Dataset Used in this Class
    Dim dsRtn As New DataSet, dsBy As New DataSet
    ''' <summary>
    ''' ds receives the parsed request in the fetch, delete and UI-event paths; DsSel receives the
    ''' view result in FnFetchFrmDB.
    ''' </summary>
    Dim ds As New DataSet, DsSel As New DataSet
    Private strapprove As String
    Private strPKID As String
    Private StrBrId As String
    Private strchecksum As String
    ''' <summary>
    ''' Commit flag read by FnSetToDB and FnDeleteFrmDB: "-1" means commit, and any other value
    ''' makes the closing step roll back.
    ''' </summary>
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
    ''' <summary>
    ''' Key under which objtxn tracks the connection and transaction; every create, begin, commit,
    ''' rollback and close call for one request must pass the same value.
    ''' </summary>
    Private strUnqID As String
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm As String
    Private StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strSellerCode As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private dss, dsdraft As New DataSet
    ''' <summary>
    ''' VB declares (2) as indices 0 to 2; these methods use element 0 for a status code and element
    ''' 1 for XML or a message.
    ''' </summary>
    Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2) As String
    Private dsChrgTmp As New DataSet
    Private strChargeID(2) As String
    Private StrOprBrId As String
    Private dsnew, DsObj As New DataSet
    Private strtxnflag As String
    Private Ret(2), RetDesc(2) As String
    Private strScrID As String
    Private dsAddRef, dsAdd As New DataSet, dradd As DataRow
    Private dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Private strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems() As String
    Private inti As Integer
    Private IntVald As Integer
    Private strScrMVal As String
    Private stropbrid As String
    Private DRW As DataRow
    Private strUsrID As String
    Private strDtTime As String

    ''' <summary>
    ''' Hold the Boolean results of FuncCreateConnection and FuncBeginTransaction.
    ''' </summary>
    Private Shadows tranmode1 As Boolean
    Private Shadows tranmode2 As Boolean

    ''' <summary>
    ''' Fund fields copied as strings from row 0 of the request's first table in FnSetToDB and
    ''' passed as-is to the data access routines.
    ''' </summary>
    Private strFundCode As String
    Private StrFundName As String
    Private StrBuyingdate As String
    Private StrTotalQty As String
    Private StrNAV As String
    Private StrTotalAmount As String
    Private StrBuyID As String
    Private StrRemainigUnits As String
    Private StrDividendAmount As String
    Private StrTotalDividend As String

#Region "Set Method"

    ''' <summary>
    ''' Parses the request twice, first through FnAssgnEvToStr to fill the shared fields and then
    ''' into dsRtn with the screen schema, and echoes it back as XML with status "-1". It makes no
    ''' database call.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsInit As New DataSet
            Dim strInit(2) As String
            dsInit.DataSetName = "DETAIL"
            ' Must run first, because it sets strerrmsg, strlang and the other shared fields that
            ' the serialization below relies on.
            FnAssgnEvToStr(strXml, ColnEntVar, dsInit)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' "-1" is the success code used throughout the class, so an initial page load always
            ' reports success unless parsing throws.
            strInit(0) = "-1"
            strInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strInit

        Catch
            Throw
        End Try
    End Function

#Region "Property Set"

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

#End Region

    ''' <summary>
    ''' Parses strXML into DS and the entity collection ColnEntVar, then copies the event values the
    ''' rest of the class depends on into fields. Every caller passes ColnEntVar as Coln, and the
    ''' body works on the field directly.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string is read from configuration on every request, so a
            ' configuration change takes effect on the next call.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The unique key is user id, menu id and date-time concatenated; for example user
            ' "u1", menu "m2" and time "t 3" give "u1m2t 3", and removing spaces turns it into
            ' "u1m2t3".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            'The below line is included for concurrent connection in Oracle
            strUnqID = Replace(strUnqID, " ", "")
            ' strUsrID and strDtTime read the same entities as strCrtdBy and strCrtdDtTime, so
            ' each pair always holds equal values.
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Set Method"

    'Purpose : This function is used to set ScrXmlData to Database.
    'Details : This function further calls transacion layer for INSERT, UPDATE command.

    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        Dim i As Integer
        Dim shrt As Integer
        Dim numvalue As Integer
        Dim numline As Integer
        Dim strPurpose As String
        Dim StrRel As String
        Dim strAccId As String
        Dim strGLID As String
        Dim strcons As String
        Dim strOrgid As String
        Dim strtbldispflds As String
        Dim strctrySwift As String
        Dim strscrcd As String
        Dim struniqueID As String
        Dim strRefKeyID As String
        Dim strRefkeyval As String
        Dim strRefname As String

        ' Routes by operation tag: NC and GC insert, MC modifies, A approves; the outcome is
        ' decided by StrCommitFld, which the Finally block turns into a commit or a rollback.
        Try

#Region "Local Variables Declaration"

            'For returning the functions return multiple values
            Dim strTmpRet(2) As String
            Dim StrdsDrftTenor As New DataSet
            Dim dsDividendReceivedEntry As New DataSet
            Dim dss As New DataSet
            Dim dsTempPM As New DataSet
            Dim strDivReinvestment As String = "0"
            Dim strDivTxnFlg As String

#End Region

            ' The flag starts as success; each branch sets "0" when its data call fails, and the
            ' Finally block then rolls the work back.
            StrCommitFld = "-1"
            ' Sets strOPRTN, strUnqID and strconn, which the branch choice and every transaction
            ' call below need.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' A second parse into dsRtn with the screen schema; dsRtn is both the source of the
            ' fund fields and the dataset serialized into the response.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' All ten columns must exist in row 0 of the first table and be non-null; CStr on
            ' DBNull raises InvalidCastException, which the Catch rethrows before any connection
            ' is opened.
            strFundCode = CStr(dsRtn.Tables(0).Rows(0)("FundCode"))
            StrFundName = CStr(dsRtn.Tables(0).Rows(0)("FundName"))
            StrBuyingdate = CStr(dsRtn.Tables(0).Rows(0)("Buyingdate"))
            StrTotalQty = CStr(dsRtn.Tables(0).Rows(0)("TotalQty"))
            StrNAV = CStr(dsRtn.Tables(0).Rows(0)("NAV"))
            StrTotalAmount = CStr(dsRtn.Tables(0).Rows(0)("TotalAmount"))
            StrBuyID = CStr(dsRtn.Tables(0).Rows(0)("BuyID"))
            StrRemainigUnits = CStr(dsRtn.Tables(0).Rows(0)("RemainigUnits"))
            StrDividendAmount = CStr(dsRtn.Tables(0).Rows(0)("DividendAmount"))
            StrTotalDividend = CStr(dsRtn.Tables(0).Rows(0)("TotalDividend"))

            ' Every data access call below runs on this connection because it passes the same
            ' strUnqID key.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The insert runs in a RepeatableRead transaction so rows it reads stay unchanged
                ' until the Finally block commits or rolls back.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strDivTxnFlg = "Y"
                'inserting into INV_TDivReceivables
                strLclRet = objdal.FuncINV_sDividendEntry(strUnqID, strXml, strFundCode, StrFundName, StrBuyingdate, StrTotalQty, StrNAV, StrTotalAmount, StrBuyID, StrRemainigUnits, StrDividendAmount, StrTotalDividend, AllowOverride, strlang, strscrcd, strCrtdBy, struniqueID, strOPRTN)
                ' The data access call returns "-1" on success; either way its element 1 becomes
                ' the message text, and only a non "-1" result forces a rollback.
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                    strerrmsg = strLclRet(1)
                Else
                    StrCommitFld = "-1"
                    strerrmsg = strLclRet(1)
                End If
            ElseIf strOPRTN = "MC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption


                strLclRet = objdal.FuncINV_sDividendEntryMOD(strUnqID, strFundCode, StrFundName, StrBuyingdate, StrTotalQty, StrNAV, StrTotalAmount, StrBuyID, StrRemainigUnits, StrDividendAmount, StrTotalDividend, strXml, AllowOverride)
                If strLclRet(0) = "-1" Then
                    ' Message texts come from the resource store in the user's language (strlang),
                    ' keyed by the message id.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")
                Else
                    strMsgID = "E001"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strlang, "MSG"), "")
                End If

            ElseIf strOPRTN = "A" Then

                ' The record key comes from HDU_PK_ID in the request's TBLCONTROLDEF table, which
                ' must be present for approval requests.
                strPKID = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                strtxnflag = "Y"
                ' Approval of the pending record and the master creation below run in the same
                ' transaction, so a failure in either undoes both.
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)

                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim strNxtlvlRj As String = "N"
                Dim strFinalApproved As String = "Y"
                ' Passes "N" for next-level reject and "Y" for final approval, so this path always
                ' finalizes the record.
                strLclRet = objdal.FuncFAM_sINSMasterCreation(strUnqID, strXml, strRefKeyID, strRefkeyval, strRefname, AllowOverride, strNxtlvlRj, strFinalApproved, strOPRTN, "")
                ' Example: FnApprove returning "-1" and master creation returning "-1" keeps the
                ' commit flag, leading to P003; FnApprove returning "0" sets the flag and
                ' strLclRet(0) to "0", rolls back and appends E001.
                If strAppRet(0) = "0" Or strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                    strLclRet(0) = "0"
                End If
                ' P003 is only recorded in strMsgID here; no message text is appended for the
                ' success case.
                If StrCommitFld = "-1" Then
                    strMsgID = "P003"
                Else

                    strMsgID = "E001"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTheDll.FNReadResource("E001", strlang, "MSG"), "")
                End If

                'UnAuthorized Insert
            Else
                If strAppRet(0) = "2" Then
                    strMsgID = "P014"

                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                    StrCommitFld = "0"
                End If

            End If
            ' Element 0 keeps the status chosen above, and element 1 is replaced by the full
            ' response XML including accumulated messages.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception

            Throw
        Finally
            ' Runs after both a normal return and a rethrown exception, so the connection opened
            ' above is always closed once the transaction is resolved.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)

            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If

            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Runs a child-approval check for the customer's share account and turns each reported problem
    ''' into an ERROR message. Results come back through the ByRef strLclRet array, whose element 0
    ''' becomes "0" when the check reports problems.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()


        Try
            Const strMETHOD As String = "FnChkChildApproval"


            Dim intrws As Integer
            Dim inti As Integer
            Dim strBSDATE As String
            Dim strRetVal(2) As String
            Dim straccntID As String
            Dim StrMsgParameter As String

            ' The business date is read from ColnEntVar, so an earlier FnAssgnEvToStr must already
            ' have filled the collection for this request.
            strBSDATE = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Requires CUS_tCusMst and CUS_tShrAcctMst tables with at least one row in ds; a
            ' missing table gives a null reference and an empty one an index error.
            StrBrId = CStr(ds.Tables("CUS_tCusMst").Rows(0)("BrID"))

            strPrdId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"))
            straccntID = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID"))

            strRetVal = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, straccntID, strBSDATE)
            ' When the caller already failed, its message is carried into strerrmsg so the new
            ' messages are appended after it instead of replacing it.
            If strLclRet(0) = "0" Then

                strerrmsg = strLclRet(1)

            End If

            Dim dsinit As New DataSet
            ' Here "0" means the check found problems, and element 1 then holds XML with one row
            ' per problem carrying ERRORNO and VALUE.
            If strRetVal(0) = "0" Then
                dsinit = objTDll.FnXMLToDS(strRetVal(1), "")
                intrws = dsinit.Tables(0).Rows.Count - 1
                ' Example: two rows, numbered "E1" and "E2", append two ERROR messages in order,
                ' and strLclRet(1) ends holding both.
                For inti = 0 To intrws
                    strLclRet(0) = strRetVal(0)
                    strerrmsg1 = objTDll.FNReadResource(CStr(dsinit.Tables(0).Rows(inti)("ERRORNO")), strlang, "MSG")
                    ' FnAssgnMsgParam merges the row's VALUE into the localized message text
                    ' before it is appended.
                    StrMsgParameter = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(CStr(dsinit.Tables(0).Rows(inti)("VALUE")), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(dsinit.Tables(0).Rows(inti)("ERRORNO")), "ERROR", StrMsgParameter, "")
                    strLclRet(1) = strerrmsg
                Next inti

            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record for display by operation tag: M loads for modification, N loads purchase
    ''' values for a new entry, U loads a pending unauthorized version, and V validates the key and
    ''' loads the stored record. No transaction is started; the connection is closed in Finally even
    ''' on early returns.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim dsChkListBox As DataSet
        Dim DsSelchk As DataTable
        Dim DsSelchk1 As DataSet
        Dim StrSelChkLstr As String
        Dim inti As Integer

        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Fund code and name are the lookup keys for every branch below, so both columns must
            ' be present and non-null in the request.
            strFundCode = CStr(dsRtn.Tables(0).Rows(0)("FundCode"))
            StrFundName = CStr(dsRtn.Tables(0).Rows(0)("FundName"))

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                StrRet = objdal.FuncINV_sDividendEntrySEL(strUnqID, strFundCode, StrFundName, AllowOverride)

                ' On success the data access XML holds a table named "table" whose row 0 supplies
                ' the screen values; any other status returns "0" with message P019.
                If StrRet(0) = "-1" Then
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                ' Source and screen names differ for some fields: TotalQuantity fills TotalQty,
                ' NAVPerUnit fills NAV and RemainingUnits fills RemainigUnits.
                dsRtn.Tables("TBLCONTROL").Rows(0)("BuyingDate") = dsAdd.Tables("table").Rows(0)("BuyingDate")
                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalQty") = dsAdd.Tables("table").Rows(0)("TotalQuantity")
                dsRtn.Tables("TBLCONTROL").Rows(0)("NAV") = dsAdd.Tables("table").Rows(0)("NAVPerUnit")
                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalAmount") = dsAdd.Tables("table").Rows(0)("TotalAmount")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BuyID") = dsAdd.Tables("table").Rows(0)("BuyID")
                dsRtn.Tables("TBLCONTROL").Rows(0)("RemainigUnits") = dsAdd.Tables("table").Rows(0)("RemainingUnits")
                dsRtn.Tables("TBLCONTROL").Rows(0)("DividendAmount") = dsAdd.Tables("table").Rows(0)("DividendAmount")
                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalDividend") = dsAdd.Tables("table").Rows(0)("TotalDividend")

                StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                End If

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                StrRet = objdal.FuncINV_sDividendEntryNew(strUnqID, strFundCode, StrFundName, AllowOverride)

                ' The returned status is not checked here; the conversion runs directly on element
                ' 1, and the status is set to "-1" afterwards.
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                dsRtn.Tables("TBLCONTROL").Rows(0)("BuyingDate") = dsAdd.Tables("table").Rows(0)("BuyDate")
                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalQty") = dsAdd.Tables("table").Rows(0)("Quantity")
                dsRtn.Tables("TBLCONTROL").Rows(0)("NAV") = dsAdd.Tables("table").Rows(0)("NAVOrNFOPrice")
                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalAmount") = dsAdd.Tables("table").Rows(0)("TotalValue")

                StrRet(0) = "-1"

            ElseIf strOPRTN = "U" Then
                ' strPKID is read from the request's control table before the pending record is
                ' loaded.
                strPKID = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                ' The pending record is stored as XML inside the first cell of the first returned
                ' table, so it is unpacked twice and then replaces dsRtn entirely.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn = objTDll.FnXMLToDS(CStr(dss.Tables(0).Rows(0)(0)), "")
                ' The replacement dataset has its own control definition, so the key read from the
                ' request is written back to keep the response tied to the requested record.
                dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                dsChkListBox = New DataSet
                StrRet(0) = "-1"

            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Key validation serializes ds rather than dsRtn; a "0" result is returned at once
                ' with the validation message, and Finally still closes the connection.
                Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))

                If Ret(0) = "0" Then

                    StrRet(0) = Ret(0)
                    StrRet(1) = Ret(1)
                    Return StrRet

                ElseIf Ret(0) = "-1" Then

                    '************************
                    ' Purpose : In order to check whether the record exists in the DB without taking into account
                    '            status(Authorised or Deletion)so the first Funtion check_exits is executed.
                    ' When there is no record with this key condition then the second function fetchfromDB is executed.
                    '************************
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    ' "0" from FnChkExists means no record matches the key, reported to the caller
                    ' as status "1", distinct from both success and failure.
                    If strLclRet(0) = "0" Then
                        'If the record with this keyfields not present in Database DB displayed
                        StrRet(1) = strLclRet(1)

                        StrRet(0) = "1"
                        Return StrRet
                    Else
                        'Record fetched from the Physical table.
                        StrRet = objdal.FuncINV_sDividendEntryVIEW(strUnqID, strFundCode, StrFundName, AllowOverride)

                        DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                        ' With no "Table" in the result the method appends P019 and returns "0";
                        ' with the table present but empty, StrRet keeps the status returned by
                        ' the view call.
                        If (DsSel.Tables.Contains("Table")) Then
                            '***********************
                            'Record with the key field present in the database executes here.
                            If DsSel.Tables("Table").Rows.Count > 0 Then

                                ' Same column mapping as the modify path, read by table index 0
                                ' instead of by name.
                                dsRtn.Tables("TBLCONTROL").Rows(0)("BuyingDate") = DsSel.Tables(0).Rows(0)("BuyingDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalQty") = DsSel.Tables(0).Rows(0)("TotalQuantity")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NAV") = DsSel.Tables(0).Rows(0)("NAVPerUnit")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalAmount") = DsSel.Tables(0).Rows(0)("TotalAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("BuyID") = DsSel.Tables(0).Rows(0)("BuyID")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("RemainigUnits") = DsSel.Tables(0).Rows(0)("RemainingUnits")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DividendAmount") = DsSel.Tables(0).Rows(0)("DividendAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("TotalDividend") = DsSel.Tables(0).Rows(0)("TotalDividend")

                                DsSelchk1 = New DataSet
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, strFundCode, StrFundName)
                                If StrRetLcl(0) = "-1" Then
                                    'Purpose: To get the Records For previously tagged Deletion List Box 
                                    DsSelchk1 = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        End If
                    End If
                End If
            End If
            ' The task name is set to ChkLstBoxLoad in the entity collection before serializing,
            ' so every response that reaches this point carries it.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        Finally
            ' Only the connection is closed because this method never begins a transaction.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "Delete Method"

    'Purpose : This function is used to delete ScrXmlData to Database.
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' Deletes the pending unauthorized entries for this menu inside a RepeatableRead
        ' transaction and returns "-1" with message P002 on success or "0" with E001 on failure.
        Const strMETHOD As String = "FnDeleteValuesFrmDB"
        Dim asyncrhno As Boolean

        Try

            Dim StrDelMsg As String
            Dim StrMsgParameter As String
            Dim ErrorRetValue(2) As String
            Dim strLclRtn(2) As String
            ' Both ErrorRetValue(0) and StrReferenced start at "-1", so execution takes the outer
            ' first branch and then its inner Else, which performs the delete.
            ErrorRetValue(0) = "-1"
            strLclRtn(0) = "-1"
            Dim StrReferenced As String
            Dim dsForeign As New DataSet
            StrReferenced = "-1"
#Region "Local Variable Declaration"

            'Deletes the Record

            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)


            ' The request must carry TBLCONTROLDEF, TBLCONTROL and CUS_tCusMst, each with a row;
            ' the first table's name is kept in strTblName.
            strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            strTblName = ds.Tables(0).TableName
            ' Menu values are written into the control row, and the dataset is then serialized
            ' back into strXml.
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = CStr(ds.Tables("CUS_tCusMst").Rows(0)("MemLName"))

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

#End Region

            strXml = objTDll.FnDSToXML(ds)

            'If the primary key also met all the requirements as told then record is deleted.

            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
            ' asyncrhno is True while the transaction is open and unresolved; if an exception
            ' skips the commit or rollback below, Finally rolls back.
            asyncrhno = True

            If StrReferenced = "-1" Then

                If ErrorRetValue(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                ' A failure result here carries XML rows of ERRORNO and VALUE, each turned into a
                ' VALIDATION message, and the status is marked "0".
                If ErrorRetValue(0) <> "-1" Then

                    dsForeign = objTDll.FnXMLToDS(ErrorRetValue(1), "")

                    For IntVald = 0 To dsForeign.Tables(0).Rows.Count - 1
                        StrDelMsg = objTDll.FNReadResource(CStr(dsForeign.Tables(0).Rows(IntVald)("ERRORNO")), strlang, "MSG")
                        StrMsgParameter = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(CStr(dsForeign.Tables(0).Rows(IntVald)("VALUE")), StrDelMsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(dsForeign.Tables(0).Rows(IntVald)("ERRORNO")), "VALIDATION", StrMsgParameter, "")
                        ErrorRetValue(0) = "0"
                        ErrorRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else

                    ' FnDelUnAuthRecs returns "-1" on success; any other value sets the commit
                    ' flag to "0" so the transaction is rolled back.
                    ErrorRetValue = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If ErrorRetValue(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If ErrorRetValue(0) = "-1" Then
                        If ErrorRetValue(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If ErrorRetValue(0) = "-1" Then
                            ' On success P002 is appended and the response XML is rebuilt from ds
                            ' with the accumulated messages.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            ErrorRetValue(0) = "-1"
                            ErrorRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = ErrorRetValue(1)
                            ErrorRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else

                        ' On failure E001 is appended and status "1" is stored in ErrorRetValue;
                        ' the value returned to the caller comes from strLclRtn(0), which becomes
                        ' "0".
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        ErrorRetValue(0) = "1"
                        ErrorRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If
                End If

            Else

                ' Same delete and messaging sequence as the first branch, used when StrReferenced
                ' is not "-1".
                ErrorRetValue = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If ErrorRetValue(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If ErrorRetValue(0) = "-1" Then
                    If ErrorRetValue(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If ErrorRetValue(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        ErrorRetValue(0) = "-1"
                        ErrorRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = ErrorRetValue(1)
                        ErrorRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                Else

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    ErrorRetValue(0) = "1"
                    ErrorRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
            End If

            ' Resolves the transaction here and clears asyncrhno so that Finally does not roll
            ' back a transaction already committed or rolled back.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                asyncrhno = False
                strLclRtn(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                asyncrhno = False
                strLclRtn(0) = "0"
            End If

            ' Element 1 carries whichever response XML the chosen branch built.
            strLclRtn(1) = ErrorRetValue(1)

            Return strLclRtn
        Catch
            Throw
        Finally
            If asyncrhno Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region


    'Purpose :: TO Assign Descr Fields
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        ' Looks up a description for strSellerCode and writes its SellerCode value into the
        ' DSellerCode column of row 0 of FAM_tMasterCreation.
        Const strMETHOD As String = "FnAssignDescrFlds"
        Try
            Dim dsSellerCode As New DataSet
            Dim strlRet() As String
            strlRet = objdal.FnGetDesc(strUnqID, strSellerCode)
            If strlRet(0) = "-1" Then
                dsSellerCode = objTheDll.FnXMLToDS(strlRet(1), "")
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If
            ds.Tables("FAM_tMasterCreation").Rows(0)("DSellerCode") = dsSellerCode.Tables(0).Rows(0)("SellerCode")

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim strobjectxml As String
        Dim strColName As Collection
        Dim strColValue As Collection
        Const strMETHOD As String = "FnRtnListItem"

        Try
            strColName = New Collection
            strColValue = New Collection
            Dim dsFRK As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            ' The list query below runs on this connection, which is closed in Finally whatever
            ' the outcome.
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then

                ' If the PrdID column is absent, strPrdId keeps whatever value the class field
                ' already holds, and that value is passed as the parameter.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"))
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Names and values are added to two parallel collections in the same order, so
                ' parameters are paired by position.
                strColName.Add("@P_PrdID")
                strColValue.Add(strPrdId)

            End If



            ' FuncInitComp is called before each list query on ObjWELNONO.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, strColValue, strColName)
            strobjectxml = objTDll.FnDSToXML(DsObj)

            Return strobjectxml
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles field-change events for TXTConstCode, CBOCustomerType and TXTPrdID: it validates the
    ''' entered value, copies looked-up values into dsRtn and rebuilds TBLOMTASK. The returned array
    ''' is the class field strLclRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Const strMETHOD As String = "FnCallFrmUIEvent"
        Dim dsConstCode, dsShrType As DataSet
        Dim strTempDate As String
        Dim strTempCRDate As String

        Try
            Dim RetStr(2) As String
            dsConstCode = New DataSet
            ' Status starts as success, and only a failed validation below changes it to "0".
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' PrdID and ConstCode are read for every event, so both tables need a row even when
            ' another control raised the event.
            strPrdId = CStr(dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"))
            Dim ctrvalue As Object = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim strConsttype, strCnstMsg, strPrdMsg As String

            ' ctrvalue is an Object, so this comparison and the ones on row values below are
            ' resolved at run time.
            If ctrvalue <> "" And ctrlname = "TXTConstCode" Then
                strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, CStr(ctrvalue))
                If strLclRet(0) = "-1" Then
                    dsConstCode = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsConstCode.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strConsttype = "I"
                    Else
                        strConsttype = "O"
                    End If
                    ' The type text is kept in the hidden ConstypeHdn field so a later product
                    ' change can reuse it without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsConstCode.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember runs first because it drops and recreates TBLOMTASK; Fntask
                    ' then appends its rows, and reversing the order would discard them.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", "")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If
                    Fntask(dsRtn, "", strConsttype)
                Else
                    ' An invalid code gives V002 with the field's screen caption merged into the
                    ' text, and status "0".
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strCnstMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strCnstMsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' A customer-type change always applies the individual layout through Fntask.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem", "")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem", "")
                End If
                Fntask(dsRtn, "", "I")
            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    dsShrType = New DataSet
                    ' The share type lookup copies HasRepatriate into WhetherRepatriate and
                    ' PrdShrtDesc into ShrType, which FntaskMember then reads to show or hide the
                    ' repatriation fields.
                    dsShrType = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, CStr(dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"))), "")
                    If dsShrType.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsShrType.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsShrType.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strConsttype = "I"
                        Else
                            strConsttype = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If
                        Fntask(dsRtn, "", strConsttype)
                    End If

                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' Element 0 is a string compared with the number -1 at run time, so "-1"
                    ' matches after conversion.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        ' Charge IDs are joined with "|" and no trailing separator, and replace
                        ' the current ChargeId value. For example, rows C1, C2, C3 give "C1|C2|C3".
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        ' With no charge rows the loop body never runs and ChargeId stays empty.
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strPrdMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strPrdMsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' Element 1 is rebuilt from dsRtn and strerrmsg, replacing any bare message text set
            ' by the validation branches above.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "Task "

    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Const strMETHOD As String = "Fntask"
        Try
            Dim strGrde As String

            Dim blnEnable As Boolean = False

            ' This is added for update
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            'For hold mode
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then

                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)

            End If

            ' TBLOMTASK must already exist with its columns, which FntaskMember creates, because
            ' every row is appended through FnTaskGroup.
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                End If
            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                End If
            End If

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Recreates TBLOMTASK with its seven string columns and then appends rows that show or hide
    ''' the member account controls. Member shows them, Non Member hides them, and any other type
    ''' leaves only the blank first row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Const strMETHOD As String = "FntaskMember"
        Try
            Dim blnEnable As Boolean = False
            Dim Cols As DataColumnCollection
            Dim Row As DataRow
            ' DataTableCollection.Remove throws when no table of that name exists, so the incoming
            ' dataset must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Row = ds.Tables("TBLOMTASK").NewRow()
            ' The row is added before columns exist and stays blank, because FnTaskGroup with
            ' IsNewDataRow always writes to a new row after it; for example, its first call writes
            ' at index 1.
            ds.Tables("TBLOMTASK").Rows.Add(Row)
            'Create columns
            Cols = ds.Tables("TBLOMTASK").Columns
            With Cols
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With

            Dim strTask As String = ""

            If strCusType = "Mem" Then
                strTask = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strTask = "HideMemDet"
            Else
                strTask = ""
            End If

            ' This is added for update
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            'For hold mode
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strTask = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    ' Repatriation fields are shown only when WhetherRepatriate is exactly "Yes";
                    ' any other value hides their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)

                    Else

                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    End If
                Else

                    ' In editable mode the same controls get enable "y"; in ReadOnly mode they get
                    ' enable "n" with visibility unchanged.
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)

                    Else

                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                    End If
                End If
            ElseIf strTask = "HideMemDet" Then

                ' Non-member mode hides the account, currency, charge and repatriation controls
                ' with row hide, whatever the mode.
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)

                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", FocusToCtlID:=Nothing, IsNewDataRow:=True)
            End If

        Catch
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Returns the next sequence value for Purpose. When GetCurrentValue returns an empty string,
    ''' the sequence is initialized first, and the first value is taken with the prefix and suffix;
    ''' later calls pass strlocation instead.
    ''' </summary>
    Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strGetValue As String
            Dim strNextValue As String

            With objseq
                strGetValue = .GetCurrentValue(strUnqID, Purpose, "")

                If strGetValue = "" Then

                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strNextValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")

                    ' Sequence calls return XML whose first table's first row holds the number in
                    ' a Value column.
                    Return objTDll.FnXMLToDS(strNextValue, "").Tables(0).Rows(0).Item("Value")
                End If

                strNextValue = .GetNextValue(strUnqID, Purpose, strlocation)

                Return objTDll.FnXMLToDS(strNextValue, "").Tables(0).Rows(0).Item("Value")
            End With
        Catch
            Throw
        End Try
    End Function

#Region "FnTaskGroup"
    ''' <summary>
    ''' Writes one TBLOMTASK row for CtlID. With IsNewDataRow True, a row is appended when the next
    ''' index is past the end; with False, the last row is overwritten. Example: with three rows,
    ''' True writes to a new row at index 2 + 1 = 3, and False overwrites index 2.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim intTaskCount As Integer
        Dim rowTask As DataRow
        Try
            ' index number is set as note in formmgr.htm
            intTaskCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            ' With IsNewDataRow False and an empty table, the index is -1, so the table must
            ' already hold at least one row.
            If IsNewDataRow = True Then
                intTaskCount = intTaskCount + 1
                If (dsTask.Tables("TBLOMTASK").Rows.Count <= intTaskCount) Then
                    rowTask = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(rowTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("CTLID") = CtlID
            ' An omitted Char parameter equals Nothing (character code zero), so each unset flag
            ' is stored as an empty string rather than left null.
            If Not (yRnEnable = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("ENABLE") = ""
            End If
            If Not (yRnVisible = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("VISIBLE") = ""
            End If
            If Not (yRnReadOnly = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("READONLY") = ""
            End If
            If Not (yRnRowHide = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("ROWHIDE") = ""
            End If
            If Not (yRnClearCtl = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("CLEARCTL") = ""
            End If
            ' In VB string comparison an empty string equals Nothing, so both an omitted and an
            ' empty FocusToCtlID store "".
            If Not (FocusToCtlID = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function
#End Region
    ''------------------------------Objective Message --------------------------------

    Public Property ScrXmlSchema() As String
        Get
            ' Supplies the schema for every FuncGetXMLString call, so it must be set before any
            ' public method is called.
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            ' Supplies field captions for the V002 validation messages built in FnCallFrmUIEvent.
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

#Region "AUTONUMGENY"
#Region "UDFFUNCONTRLLID"

#End Region
#Region "AutoNumberGenaration"
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        'Purpose: Gets the next sequence no used in database for specified purpose, sets it
        '         and returns the sequence number

        Dim strPrevVal As String
        Dim strNewNum As String
        Const strMETHOD As String = "FnSetAutoNum"

        Try

            Dim dsAutoNo As New DataSet
            Dim dsSetAutoNo As New DataSet
            With objseq
                ' Takes the next value for the purpose and branch, then writes it back with
                ' SetNextValue. If the result reports Changed other than "0", the value it returns
                ' is used instead.
                dsAutoNo = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsAutoNo.Tables.Count > 0 Then
                    If dsAutoNo.Tables(0).Rows.Count > 0 Then
                        strPrevVal = CStr(dsAutoNo.Tables(0).Rows(0)("Value"))
                        dsSetAutoNo = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strPrevVal, strPurpose, "", strBrID), "")
                        If dsSetAutoNo.Tables(0).Rows(0)("Changed") <> "0" Then
                            strPrevVal = CStr(dsSetAutoNo.Tables(0).Rows(0)("Value"))
                        End If
                        ' When the sequence XML has no table or no row, nothing is returned and
                        ' the caller gets Nothing.
                        Return strPrevVal
                    End If
                End If

            End With
        Catch
            Throw
        Finally

        End Try

    End Function
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        'Purpose: Gets the next sequence no used in database for specified purpose

        Dim strPrevVal As String
        Dim strNewNum As String
        Const strMETHOD As String = "FnGetAutoNum"

        Try
            Dim dsAutoNo As New DataSet
            Dim dsSetAutoNo As New DataSet

            With objseq
                ' Reads the next value without writing it back, using the branch in the class
                ' field StrBrId; that field is set by FnChkChildApproval.
                dsAutoNo = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId), "")
                If dsAutoNo.Tables(0).Rows.Count > 0 Then
                    strPrevVal = CStr(dsAutoNo.Tables(0).Rows(0)("Value"))
                    Return strPrevVal
                End If

            End With
        Catch
            Throw
        Finally

        End Try

    End Function
#End Region
#End Region
#Region "AddsDs"

    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of strAddsXml according to the
    ''' operation and returns the result in attribute format. NC, GC and A are marked auto-approved
    ''' when FnChkApprv returns "0"; otherwise NC and GC are left pending. MC records only the
    ''' modifier and date.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Const strMETHOD As String = "FnAssignAddsToDS"

        Try
            Dim dsAdds As New DataSet
            Dim dtAudit As New DataTable
            Dim StrAuditXML As String
            Dim strAppr(2) As String

            ' strAddsXml must yield a table named ITEMDET, because every assignment below selects
            ' the table by that name.
            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")

            'Purpose: to assign the audit details for all the operations.
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strAppr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppr(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these blank fields only create the
                    ' columns and leave their cells null.
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strAppr = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppr(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            End If

            ' Creator and date are added for every operation, including tags outside the branches
            ' above.
            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")

            StrAuditXML = objTDll.FnXMLInAttrFrmt(dsAdds)

            Return StrAuditXML
        Catch
            Throw
        End Try

    End Function
#Region "Ds assign"
    'This function is used for Assigning values to Dsets.
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")

        ' When ItmName is not yet a column, it is added as a string column and ItmVal is written
        ' to every row. An empty ItmVal adds the column without writing. TblNumber is a string, so
        ' the table is selected by name.
        Const strMETHOD As String = "FnAssignToDS"
        Try
            Dim intCount As Integer
            If Not (DSet.Tables(TblNumber).Columns.Contains(ItmName)) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))

                For intCount = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intCount)(ItmName) = ItmVal.ToString()
                    End If
                Next
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString()
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Const strMETHOD As String = "FnAssignToDS"
        Try
            ' Always adds the column, so a column of that name must not exist, and the first table
            ' needs at least one row.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()

        Catch ex As Exception
            Throw
        End Try
    End Function
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")

        Dim blnItmAvalbl As Boolean = False

        Const strMETHOD As String = "FnAssignToDSApp"

        Try
            Dim intCount As Integer
            ' Column names are matched with the = operator one by one; a missing name is added as
            ' a string column before the rows are filled.
            For intCount = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If (DSet.Tables(StrTblNum).Columns(intCount).ColumnName = strItmName) Then

                    blnItmAvalbl = True
                    Exit For
                End If
            Next
            If Not (blnItmAvalbl) Then DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            ' Every row gets the value; for example, with three rows and "Y", all three become
            ' "Y", while an empty value leaves them unchanged.
            For intCount = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(intCount)(strItmName) = strItmVal.ToString()
                End If
            Next
        Catch
            Throw
        Finally

        End Try

    End Function
#End Region
#End Region
#Region "AutoNumberGenaration"
#End Region

End Class
End Namespace
