' Serves one data-entry screen: each public call receives the screen's XML, unpacks it into
' DataSets plus a collection of entity variables (user, menu, branch, operation tag, language,
' time), does the database work for that operation, and returns a string array whose element 0 is
' a status and element 1 is the screen XML rebuilt with any messages. FnAssgnEvToStr must run
' first, because it fills the class fields (connection string, operation tag, unique key) that
' later steps read. Every database step goes through one connection registered under strUnqID,
' which each public method opens and closes in its Finally block. FnSetToDB decides commit or
' rollback from StrCommitFld, where "-1" means success. Fntask, FntaskMember and FnTaskGroup build
' TBLOMTASK rows that carry per-control enable, visible, read-only, row-hide and clear flags back
' to the screen.
Imports System
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONO.CUS.DAL
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN

Namespace OM_CustInfo

''' <summary>
''' Per-call values such as strUnqID, strOPRTN, dsRtn, strerrmsg and strLclRet live in instance
''' fields and are overwritten on each call, so two calls running at once on one instance would
''' overwrite each other's values.
''' </summary>
Public Class OM_BranchDetl

#Region "Class Level Declarations"

    ''' <summary>
    ''' Supplies the connection string in FnAssgnEvToStr; FnDeleteFrmDB and FnSetDraft read it from
    ''' objBConfg instead.
    ''' </summary>
    Private objBbkConfig As New CBS_Config
    ''' <summary>
    ''' Assigned only in FnDeleteFrmDB, which builds its own unique key from it instead of from
    ''' strCrtdBy.
    ''' </summary>
    Private strUsrID As String
    Private strLogDtTime As String
    ''' <summary>
    ''' Business-layer object used by FnFetchFrmDB for key validation and the existence check; it
    ''' needs ScrXmlSchema and ScrXmlCaption copied in before those calls.
    ''' </summary>
    Private objBL As New BL_BranchDetl
    ''' <summary>
    ''' Reads, inserts, updates and deletes screen drafts keyed by the HDU_PK_ID value of
    ''' TBLCONTROLDEF.
    ''' </summary>
    Private objdraft As New DAL_Draft
    ''' <summary>
    ''' Data-access object for the branch record: save, approve, select, delete and description
    ''' lookups all go through it.
    ''' </summary>
    Dim objdal As New DAL_BranchDetl
    Dim objdalcom As New clsDAL_CusComFunctions
    Private ObjWELNONO As New clsWELNONO
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Owns the connection and transaction registered under strUnqID; create, begin, commit,
    ''' rollback and close must all receive the same key to act on the same connection.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objsys As New clsWELNONO
    Dim objBSyGen As New clsWELNONOGEN
    ''' <summary>
    ''' Sequence generator shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' Keeps the pending-approval copies of screen data; objUnAuth below is a second instance used
    ''' only by the fetch path.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    Dim objBSGen As New clsWELNONOGEN
    Dim objadd As New DAL_Address
    Dim objUnAuth As New TTUnAuthorized
    Dim objBConfg As New CBS_Config
    Dim objTTDepr As New StrManip
    ''' <summary>
    ''' Entity variables parsed out of the incoming XML by FuncGetXMLString; FnRtnEntColValue reads
    ''' named values such as evMnuId from it, and FuncSetXMLString writes it back into every
    ''' response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId As String
    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call; it is set through the ScrXmlSchema property,
    ''' which has to happen before any public method runs.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    ''' <summary>
    ''' StrCommitFld is the commit switch for FnSetToDB: "-1" commits in its Finally block, and any
    ''' other value rolls back.
    ''' </summary>
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strchecksum, StrCommitFld, stradd, strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String

    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Key under which the connection and transaction are registered, and which is passed to every
    ''' data-access call; FnAssgnEvToStr builds it from user, menu and time.
    ''' </summary>
    Dim strUnqID As String
    Dim strPurp As String
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String

    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrName As String
    Dim StrAccountId As String
    Dim AccountID As String
    Dim StrGuranteePeriod As String
    Dim StrDateofinstall As String
    Dim StrGLHeadId As String
    Dim StrMsgParam As String

    Dim strscreenxml As String

    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    ''' <summary>
    ''' Working copy of the screen: FuncGetXMLString refills it from the request XML on each call,
    ''' the methods update its first row, and FuncSetXMLString turns it back into the response.
    ''' </summary>
    Dim dsRtn As New DataSet

    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim strTxnFlg As String
    Dim dsBy As New DataSet
    Dim ds As New DataSet
    Dim DsSel As New Data.DataSet
    Dim dss As New Data.DataSet
    Dim dsdraft As New Data.DataSet
    Dim dsChrgTmp As New Data.DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New Data.DataSet
    Dim dsAddRef As New Data.DataSet
    Dim dsAdd As New Data.DataSet
    Dim dsDesc As New DataSet
    ''' <summary>
    ''' Each array declared with (2) has three elements, indexes 0 to 2; only 0 (status) and 1 (XML)
    ''' are filled by the code here.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2) As String
    Dim dssnew, dssupd, dsreturn As New Data.DataSet
    Dim DRW, dradd As DataRow
    Dim Ret(2), RetDesc(2) As String
    ''' <summary>
    ''' strLclRet is shared across methods; FnCallFrmUIEvent writes strLclRet(0) before any call
    ''' assigns a new array, which works because this declaration already allocates three elements.
    ''' </summary>
    Dim strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is not assigned anywhere in this class, so it stays 0 wherever FnAssignToDS uses it as
    ''' a row index.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal, stropbrid As String
#End Region

    ''' <summary>
    ''' Prepares the screen's first load without a database call: it loads the entity variables,
    ''' connection string and unique key, reparses the XML into dsRtn, and returns status "-1" with
    ''' the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsInit As DataSet = New DataSet
            Dim strFinalTxt(2) As String

            ' The name is set before FnAssgnEvToStr fills dsInit with the parsed tables.
            dsInit.DataSetName = "DETAIL"

            'Assign the EntityVariables
            FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
            'Called to Load the Dataset with the Error Messages
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' "-1" is the success status used throughout this class.
            strFinalTxt(0) = "-1"
            strFinalTxt(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strFinalTxt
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

    ''' <summary>
    ''' FnSetToDB overwrites the backing field with the evScrId entity value, so a menu ID set here
    ''' does not survive a save call.
    ''' </summary>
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


#Region "Assign value to string from Entity Variables"
    ''' <summary>
    ''' Parses the request XML into dsEnt and the ColnEntVar field (callers pass ColnEntVar itself),
    ''' then copies the entity values that the other methods read from fields. It has to run before
    ''' FuncCreateConnection, because it supplies both strconn and strUnqID.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEnt As DataSet)
        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEnt, strerrmsg, _ScrXmlSchema)
            '''Assign the Tmp value to string from collection of Entity Variables
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Concatenates user, menu and time with no separator. For example, user "U7", menu
            ' "MN1" and time "12 30 45" give "U7MN112 30 45", which the next line turns into
            ' "U7MN1123045".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            ' Stripping spaces makes the key independent of blanks in the time value;
            ' FnDeleteFrmDB builds its key without this step.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Dispatches the save-side operations by evOprtnTag. "NC"/"GC" write the record, then create
    ''' and update its pending-approval entry inside one transaction, and "GC" also removes the
    ''' draft it came from. "R" rejects, "A" approves, and "NF" saves a draft through FnSetDraft.
    ''' The returned array is strLclRet, with element 1 replaced by the rebuilt screen XML.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim StrUnAuthRet() As String
        Dim strBrName, strBrAddress, strLndLodName, strLPCertain, strLPOption, strRentInceYr, strRentIncePercent As String
        Dim strCarpet, strRentalDpt, strFrom, strTo, strRent, strMtc As String
        Dim strTranFlg, strRejXml As String
        Try
            StrUnAuthRet = New String(2) {}
            ' The call starts in the commit state; any step that fails switches it to "0", and the
            ' Finally block then rolls back.
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Every screen value comes from row 0 of the first table through CStr, which throws
            ' InvalidCastException on DBNull; the Catch then forces a rollback and rethrows.
            StrBrId = CStr(dsRtn.Tables(0).Rows(0)("BrID"))
            strBrName = CStr(dsRtn.Tables(0).Rows(0)("TXTBrName"))
            strBrAddress = CStr(dsRtn.Tables(0).Rows(0)("TXTBraddress"))
            strLndLodName = CStr(dsRtn.Tables(0).Rows(0)("TXTLndLodName"))
            strLPCertain = CStr(dsRtn.Tables(0).Rows(0)("TXTLPCertain"))
            strLPOption = CStr(dsRtn.Tables(0).Rows(0)("TXTLPOption"))
            strRentInceYr = CStr(dsRtn.Tables(0).Rows(0)("TXTRentInceYr"))
            strRentIncePercent = CStr(dsRtn.Tables(0).Rows(0)("TXTRentIncePercent"))
            strCarpet = CStr(dsRtn.Tables(0).Rows(0)("TXTCarpet"))
            strRentalDpt = CStr(dsRtn.Tables(0).Rows(0)("TXTRentalDpt"))
            strFrom = CStr(dsRtn.Tables(0).Rows(0)("TTDLFrom"))
            strTo = CStr(dsRtn.Tables(0).Rows(0)("TTDLTo"))
            strRent = CStr(dsRtn.Tables(0).Rows(0)("TXTRent"))
            strMtc = CStr(dsRtn.Tables(0).Rows(0)("TXTMtc"))
            ' The parent menu field is overwritten with the screen ID taken from the entity
            ' variables.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' HDU_PK_ID identifies the draft this screen was opened from; "GC" uses it to delete
            ' that draft after saving.
            strPKID = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            ' The branch ID serves both as the record key and as the display value for the
            ' pending-approval entry.
            strScrMnVal = CStr(dsRtn.Tables(0).Rows(0)("BrId"))
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = CStr(dsRtn.Tables(0).Rows(0)("BrId"))
            ' The connection is registered under strUnqID, so the transaction begun next and the
            ' data-access calls all share it.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Only "NC" and "GC" begin a transaction in this method, at read-committed
                ' isolation.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTranFlg = "Y"
                ' A result of "-1" in element 0 means the record was written; any other value
                ' keeps element 1 as the error text.
                strLclRet = objdal.FuncFAM_sConPurchase(strUnqID, strXml, StrBrId, strBrName, strBrAddress, strLndLodName, strLPCertain, strLPOption, strRentInceYr, strRentIncePercent, strCarpet, strRentalDpt, strFrom, strTo, strRent, strMtc)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                Else
                    StrCommitFld = "-1"
                    strerrmsg = strLclRet(1)
                End If
                ' The pending-approval entry is inserted only after a successful write, and it
                ' stores the whole screen DataSet as XML so it can be reopened later through
                ' FnFetchFrmDB "U".
                If StrCommitFld = "-1" Then
                    strScrChangXML = objTTDepr.FnDSToXML(dsRtn)
                    StrUnAuthRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                    If StrUnAuthRet(0) <> "-1" Then StrCommitFld = "0"
                End If
                ' The update of the pending-approval entry runs whatever the earlier steps
                ' returned; any result other than "-1" also forces a rollback.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                If StrRet(0) <> "-1" Then StrCommitFld = "0"
                ' For "GC", strLclRet is replaced by the draft deletion's result, so the check
                ' below looks at that result rather than the record write.
                If strOPRTN = "GC" Then
                    strLclRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P027", "validation", objTheDll.FNReadResource("P027", strlang, "MSG"), "")
                    End If
                End If
                ' Example: "NC" writes successfully ("-1") but FnInsertUnAuth returns "0", so
                ' StrCommitFld is "0" while strLclRet(0) is still "-1". The status becomes "0",
                ' and the message list restarts from "", holding only E001.
                If StrCommitFld = "0" And strLclRet(0) = "-1" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                End If
            Else
                ' Reject path: the check reads strLclRet(0) as it stands in this instance, because
                ' no data-access call is made before it. "0" reports E001 and rolls back;
                ' otherwise the pending entries for this menu and branch key are removed, P004 is
                ' reported and the work is committed.
                If strOPRTN = "R" Then
                    strRejXml = objTDll.FnDSToXML(dsRtn)
                    If strLclRet(0) = "0" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    ' Returning here still runs the Finally block, which calls commit again
                    ' (StrCommitFld is still "-1") and closes the connection.
                    Return StrRet
                End If
                If strOPRTN = "NF" Then
                    ' FnSetDraft opens, commits or rolls back, and closes its own transaction
                    ' under the same strUnqID, and returns its own status and XML.
                    strLclRet = FnSetDraft(strXml)
                ElseIf strOPRTN = "A" Then
                    Dim strAppXml As String = objTDll.FnDSToXML(dsRtn)
                    Dim objUnAuthApp As New TTUnAuthorized
                    Dim objStrMan As New StrManip
                    Dim strApprRet() As String
                    Dim strMsgCode As String = ""
                    ' FnApprove returns a code in element 0. "1" lets the approval proceed, and
                    ' "2" to "5" are turned into the message codes below; any other code adds no
                    ' message.
                    strApprRet = objUnAuthApp.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strApprRet(0) = "1" Then
                        ' On approval the record is finalised, and its pending entries are removed
                        ' only when that step returns "-1". The caller sees strLclRet from these
                        ' calls, not the StrRet values set alongside.
                        strLclRet = objdal.FuncFAM_sPurchaseAPP(strUnqID, strXml, StrBrId)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuthApp.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        Else
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        End If
                    ElseIf strApprRet(0) = "2" Then
                        strMsgCode = "P014"
                    ElseIf strApprRet(0) = "3" Then
                        strMsgCode = "P007"
                    ElseIf strApprRet(0) = "4" Then
                        strMsgCode = "V040"
                    ElseIf strApprRet(0) = "5" Then
                        strMsgCode = "P008"
                    End If
                    ' Codes "2" to "5" become Process messages whose text is read from resources
                    ' in the user's language; for example, "4" appends V040.
                    If strMsgCode <> "" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgCode, "Process", objStrMan.FNReadResource(strMsgCode, strlang, "MSG"), "")
                    End If
                End If
            End If
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            ' Element 1 becomes the rebuilt screen XML with all messages gathered so far, and
            ' element 0 keeps the status of the last data-access call.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' A failure anywhere forces the rollback in the Finally block before the exception is
            ' rethrown.
            StrCommitFld = "0"
            Throw
        Finally
            ' Runs for every branch, including those that already committed or rolled back
            ' themselves, and always closes the connection registered under strUnqID.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Checks whether dependent records block approval. The branch is read from TBLCONTROL, product
    ''' and account from CUS_tShrAcctMst, and the business date from the entity variables. Each
    ''' problem the data layer reports becomes an ERROR message, and results reach the caller
    ''' through the ByRef strLclRet.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim dsChild As DataSet
        Dim intRow As Integer
        Dim strAcctId, strBusnsDt As String
        Dim strChildRet() As String
        Dim strMsg As String
        Try
            strChildRet = New String(2) {}
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = CStr(ds.Tables("TBLCONTROL").Rows(0)("BrID"))
            strPrdId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"))
            strAcctId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID"))
            ' A status of "0" from FnCusChkBOChildApproval means problems were found, and element
            ' 1 then holds XML rows with ERRORNO and VALUE columns.
            strChildRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctId, strBusnsDt)
            ' When the caller's status is already "0", its message text seeds strerrmsg so the new
            ' messages are appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsChild = New DataSet
            If strChildRet(0) = "0" Then
                dsChild = objTDll.FnXMLToDS(strChildRet(1), "")
                ' Each row adds one message, and strLclRet(1) holds the cumulative list; zero rows
                ' leave strLclRet unchanged.
                For intRow = 0 To dsChild.Tables(0).Rows.Count - 1
                    strLclRet(0) = strChildRet(0)
                    strerrmsg1 = objTDll.FNReadResource(CStr(dsChild.Tables(0).Rows(intRow)("ERRORNO")), strlang, "MSG")
                    ' VALUE fills the placeholders of the resource text found for ERRORNO in the
                    ' user's language.
                    strMsg = clsXMLMessage.FnAssgnMsgParam(CStr(dsChild.Tables(0).Rows(intRow)("VALUE")), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(dsChild.Tables(0).Rows(intRow)("ERRORNO")), "ERROR", strMsg, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the screen for an operation tag. "M" fills it from the stored record, "N" starts a
    ''' blank entry, "U" reopens a pending-approval copy and "G" reopens a draft. "V" validates the
    ''' key, checks existence and fills it from the stored record. The response carries evTaskName
    ''' "ChkLstBoxLoad", except for the early returns of "G" and "V".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strUnAuth() As String
            Dim strHduPkId As String
            Dim dsDraftRec, dsDraftScr As DataSet
            Dim strDraftRet() As String
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = CStr(dsRtn.Tables(0).Rows(0)("BrId"))
            strPKID = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
            strScrMnVal = CStr(dsRtn.Tables(0).Rows(0)("BrId"))
            strTblName = dsRtn.Tables(0).TableName
            ' Opens the connection without a transaction; the Finally block closes it on every
            ' exit path.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                ' The business object needs the schema and caption before any call that uses it.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The select result is XML in element 1; it is parsed into a DataSet whose first
                ' table is addressed by the name "table".
                StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, CStr(AllowOverride))
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                If dsAdd.Tables(0).Rows(0)("AcctStat") = "L" Then
                End If
                ' Columns are copied by name from the stored row into row 0 of the screen's first
                ' table; two names differ between them, InsuCompaValue filling
                ' InsuranceCompanyValue and AddAcct filling OldAcctLink.
                dsRtn.Tables(0).Rows(0)("AssetDesc") = dsAdd.Tables("table").Rows(0)("AssetDesc")
                dsRtn.Tables(0).Rows(0)("Category") = dsAdd.Tables("table").Rows(0)("Category")
                dsRtn.Tables(0).Rows(0)("AssetSubCategory") = dsAdd.Tables("table").Rows(0)("AssetSubCategory")
                dsRtn.Tables(0).Rows(0)("HardDiskCapacity") = dsAdd.Tables("table").Rows(0)("HardDiskCapacity")
                dsRtn.Tables(0).Rows(0)("RamCapacity") = dsAdd.Tables("table").Rows(0)("RamCapacity")
                dsRtn.Tables(0).Rows(0)("Speed") = dsAdd.Tables("table").Rows(0)("Speed")
                dsRtn.Tables(0).Rows(0)("SellerCode") = dsAdd.Tables("table").Rows(0)("SellerCode")
                dsRtn.Tables(0).Rows(0)("AssetType") = dsAdd.Tables("table").Rows(0)("AssetType")
                dsRtn.Tables(0).Rows(0)("InvoiceNo") = dsAdd.Tables("table").Rows(0)("InvoiceNo")
                dsRtn.Tables(0).Rows(0)("InvoiceDate") = dsAdd.Tables("table").Rows(0)("InvoiceDate")
                dsRtn.Tables(0).Rows(0)("DateOfPurchase") = dsAdd.Tables("table").Rows(0)("DateOfPurchase")
                dsRtn.Tables(0).Rows(0)("DateOfInstall") = dsAdd.Tables("table").Rows(0)("DateOfInstall")
                dsRtn.Tables(0).Rows(0)("Qty") = dsAdd.Tables("table").Rows(0)("Qty")
                dsRtn.Tables(0).Rows(0)("PriceForQty") = dsAdd.Tables("table").Rows(0)("PriceForQty")
                dsRtn.Tables(0).Rows(0)("TotalPrice") = dsAdd.Tables("table").Rows(0)("TotalPrice")
                dsRtn.Tables(0).Rows(0)("BasePrice") = dsAdd.Tables("table").Rows(0)("BasePrice")
                dsRtn.Tables(0).Rows(0)("CGSTAmount") = dsAdd.Tables("table").Rows(0)("CGSTAmount")
                dsRtn.Tables(0).Rows(0)("CGSTpercentage") = dsAdd.Tables("table").Rows(0)("CGSTpercentage")
                dsRtn.Tables(0).Rows(0)("SGSTAmount") = dsAdd.Tables("table").Rows(0)("SGSTAmount")
                dsRtn.Tables(0).Rows(0)("SGSTpercentage") = dsAdd.Tables("table").Rows(0)("SGSTpercentage")
                dsRtn.Tables(0).Rows(0)("UTGSTAmount") = dsAdd.Tables("table").Rows(0)("UTGSTAmount")
                dsRtn.Tables(0).Rows(0)("UTGSTpercentage") = dsAdd.Tables("table").Rows(0)("UTGSTpercentage")
                dsRtn.Tables(0).Rows(0)("IGSTAmount") = dsAdd.Tables("table").Rows(0)("IGSTAmount")
                dsRtn.Tables(0).Rows(0)("IGSTpercentage") = dsAdd.Tables("table").Rows(0)("IGSTpercentage")
                dsRtn.Tables(0).Rows(0)("TDSAmount") = dsAdd.Tables("table").Rows(0)("TDSAmount")
                dsRtn.Tables(0).Rows(0)("TDSpercentage") = dsAdd.Tables("table").Rows(0)("TDSpercentage")
                dsRtn.Tables(0).Rows(0)("OnNumberOf") = dsAdd.Tables("table").Rows(0)("OnNumberOf")
                dsRtn.Tables(0).Rows(0)("GuranteePeriod") = dsAdd.Tables("table").Rows(0)("GuranteePeriod")
                dsRtn.Tables(0).Rows(0)("GuranteeExpDate") = dsAdd.Tables("table").Rows(0)("GuranteeExpDate")
                dsRtn.Tables(0).Rows(0)("ServiceProvider") = dsAdd.Tables("table").Rows(0)("ServiceProvider")
                dsRtn.Tables(0).Rows(0)("ProvForDepre") = dsAdd.Tables("table").Rows(0)("ProvForDepre")
                dsRtn.Tables(0).Rows(0)("PolicyNo") = dsAdd.Tables("table").Rows(0)("PolicyNo")
                dsRtn.Tables(0).Rows(0)("DateOfInsurance") = dsAdd.Tables("table").Rows(0)("DateOfInsurance")
                dsRtn.Tables(0).Rows(0)("DateOfExpiry") = dsAdd.Tables("table").Rows(0)("DateOfExpiry")
                dsRtn.Tables(0).Rows(0)("InsuranceCompanyValue") = dsAdd.Tables("table").Rows(0)("InsuCompaValue")
                dsRtn.Tables(0).Rows(0)("InsuranceValue") = dsAdd.Tables("table").Rows(0)("InsuranceValue")
                dsRtn.Tables(0).Rows(0)("PremiumPaid") = dsAdd.Tables("table").Rows(0)("PremiumPaid")
                dsRtn.Tables(0).Rows(0)("ClosureMode") = dsAdd.Tables("table").Rows(0)("ClosureMode")
                dsRtn.Tables(0).Rows(0)("ClosureDate") = dsAdd.Tables("table").Rows(0)("ClosureDate")
                dsRtn.Tables(0).Rows(0)("OldAcctLink") = dsAdd.Tables("table").Rows(0)("AddAcct")
                dsRtn.Tables(0).Rows(0)("SplRmk1") = dsAdd.Tables("table").Rows(0)("SplRmk1")
                dsRtn.Tables(0).Rows(0)("SplRmk2") = dsAdd.Tables("table").Rows(0)("SplRmk2")
                StrRet(0) = "-1"
            ElseIf strOPRTN = "N" Then
                ' A new entry needs no stored data, only the schema and caption on the business
                ' object.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' Reopens the copy saved by FnSetToDB's FnInsertUnAuth/FnUpdateUnAuth under the
                ' HDU_PK_ID key.
                strHduPkId = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"))
                strUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strHduPkId)
                If strUnAuth(0) = "-1" Then
                    ' The returned XML is a wrapper whose first cell holds the screen XML, so it
                    ' is parsed twice and dsRtn is replaced outright.
                    dsRtn = objTTDepr.FnXMLToDS(strUnAuth(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(CStr(dsRtn.Tables(0).Rows(0)(0)), "")
                    StrRet(0) = "-1"
                Else
                    ' Nothing pending was found: V017 is reported with status "0", and the
                    ' request's own dsRtn is returned.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
            Else
                If strOPRTN = "G" Then
                    dsDraftRec = New DataSet
                    dsDraftScr = New DataSet
                    ' A draft is stored in the same wrapped form as the pending copies, so it is
                    ' also parsed twice.
                    strDraftRet = objdraft.FnGetDraft(strUnqID, strPKID)
                    dsDraftRec = objTheDll.FnXMLToDS(strDraftRet(1), "")
                    dsDraftScr = objTheDll.FnXMLToDS(CStr(dsDraftRec.Tables(0).Rows(0)(0)), "")
                    ' Putting the key back into the reopened screen makes a later FnSetDraft
                    ' update this draft instead of inserting a new one.
                    dsDraftScr.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDraftScr, strerrmsg)
                    ' The integer -1 is converted implicitly to the string "-1".
                    StrRet(0) = -1
                    Return StrRet
                End If
                If strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation works on ds, the copy loaded by FnAssgnEvToStr; a "0" result
                    ' is returned to the caller as it stands.
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If Ret(0) = "0" Then
                        StrRet(0) = Ret(0)
                        StrRet(1) = Ret(1)
                        Return StrRet
                    End If
                    If Ret(0) = "-1" Then
                        ' "0" from the existence check returns status "1" with that check's XML,
                        ' so the caller can tell this case from a validation failure.
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        End If
                        StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, CStr(AllowOverride))
                        DsSel = New DataSet
                        DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                        ' An account in status "O" is refused with P020 and a fixed English
                        ' message, not resource text.
                        If DsSel.Tables(0).Rows(0)("AcctStat") = "O" Then
                            StrRet(0) = "0"
                            strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UNApproved records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"
                            objtxn.FuncCommitTransaction(strUnqID)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return StrRet
                        End If
                        ' Same field copy as the "M" branch, but the targets are addressed by the
                        ' table name TBLCONTROL and the source by table index 0.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AssetDesc") = DsSel.Tables(0).Rows(0)("AssetDesc")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AssetSubCategory") = DsSel.Tables(0).Rows(0)("AssetSubCategory")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("HardDiskCapacity") = DsSel.Tables(0).Rows(0)("HardDiskCapacity")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("RamCapacity") = DsSel.Tables(0).Rows(0)("RamCapacity")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Speed") = DsSel.Tables(0).Rows(0)("Speed")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("SellerCode") = DsSel.Tables(0).Rows(0)("SellerCode")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AssetType") = DsSel.Tables(0).Rows(0)("AssetType")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("InvoiceNo") = DsSel.Tables(0).Rows(0)("InvoiceNo")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("InvoiceDate") = DsSel.Tables(0).Rows(0)("InvoiceDate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfPurchase") = DsSel.Tables(0).Rows(0)("DateOfPurchase")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInstall") = DsSel.Tables(0).Rows(0)("DateOfInstall")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Qty") = DsSel.Tables(0).Rows(0)("Qty")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("PriceForQty") = DsSel.Tables(0).Rows(0)("PriceForQty")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("TotalPrice") = DsSel.Tables(0).Rows(0)("TotalPrice")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("BasePrice") = DsSel.Tables(0).Rows(0)("BasePrice")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("CGSTAmount") = DsSel.Tables(0).Rows(0)("CGSTAmount")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("CGSTpercentage") = DsSel.Tables(0).Rows(0)("CGSTpercentage")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("SGSTAmount") = DsSel.Tables(0).Rows(0)("SGSTAmount")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("SGSTpercentage") = DsSel.Tables(0).Rows(0)("SGSTpercentage")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("UTGSTAmount") = DsSel.Tables(0).Rows(0)("UTGSTAmount")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("UTGSTpercentage") = DsSel.Tables(0).Rows(0)("UTGSTpercentage")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("IGSTAmount") = DsSel.Tables(0).Rows(0)("IGSTAmount")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("IGSTpercentage") = DsSel.Tables(0).Rows(0)("IGSTpercentage")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("TDSAmount") = DsSel.Tables(0).Rows(0)("TDSAmount")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("TDSpercentage") = DsSel.Tables(0).Rows(0)("TDSpercentage")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("OnNumberOf") = DsSel.Tables(0).Rows(0)("OnNumberOf")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteePeriod") = DsSel.Tables(0).Rows(0)("GuranteePeriod")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteeExpDate") = DsSel.Tables(0).Rows(0)("GuranteeExpDate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ServiceProvider") = DsSel.Tables(0).Rows(0)("ServiceProvider")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ProvForDepre") = DsSel.Tables(0).Rows(0)("ProvForDepre")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("PolicyNo") = DsSel.Tables(0).Rows(0)("PolicyNo")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInsurance") = DsSel.Tables(0).Rows(0)("DateOfInsurance")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfExpiry") = DsSel.Tables(0).Rows(0)("DateOfExpiry")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("InsuranceCompanyValue") = DsSel.Tables(0).Rows(0)("InsuCompaValue")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("InsuranceValue") = DsSel.Tables(0).Rows(0)("InsuranceValue")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("PremiumPaid") = DsSel.Tables(0).Rows(0)("PremiumPaid")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ClosureMode") = DsSel.Tables(0).Rows(0)("ClosureMode")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ClosureDate") = DsSel.Tables(0).Rows(0)("ClosureDate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("OldAcctLink") = DsSel.Tables(0).Rows(0)("AddAcct")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("SplRmk1") = DsSel.Tables(0).Rows(0)("SplRmk1")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("SplRmk2") = DsSel.Tables(0).Rows(0)("SplRmk2")
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                        ' Any validation status other than "0" or "-1" ends here with P019 and
                        ' status "0".
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If
                End If
            End If
            ' The entity value is changed before the XML is rebuilt, so the response carries the
            ' new task name.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record that is not yet approved. It reads the entity variables itself instead of
    ''' calling FnAssgnEvToStr, and builds its key as branch|product|account from the first screen
    ''' row. An approved record is refused, and a successful delete also removes its
    ''' pending-approval entries.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strLogDt As String
        Dim strDelRet() As String
        Dim strScrKey As String
        Try
            strDelRet = New String(2) {}
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' StrBrId first takes the operating branch from evBrId and is overwritten by the
            ' screen's BrId a few lines below.
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Unlike FnAssgnEvToStr, spaces are not removed here, so the key keeps any blanks in
            ' evDateTime.
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            ' With string values, + concatenates: BrId "B01", PrdID "P2" and AccountID "A77" give
            ' "B01|P2|A77", the key used to remove the pending entries.
            strScrKey = CStr(dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("AccountID"))
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            StrBrId = CStr(dsRtn.Tables(0).Rows(0)("BrId"))
            strPrdId = CStr(dsRtn.Tables(0).Rows(0)("PrdID"))
            StrAccountId = CStr(dsRtn.Tables(0).Rows(0)("AccountID"))
            strDelRet = objdal.FuncFAM_sSELPurchase1(strUnqID, StrBrId, strPrdId, StrAccountId, CStr(AllowOverride))
            DsSel = New DataSet
            DsSel = objTDll.FnXMLToDS(strDelRet(1), "")
            ' Records whose Approve flag is "Y" are refused with a fixed P020 message and status
            ' "0", and nothing is deleted.
            If DsSel.Tables(0).Rows(0)("Approve") = "Y" Then
                strDelRet(0) = "0"
                strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"
                objtxn.FuncCommitTransaction(strUnqID)
                strDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                strDelRet(0) = "0"
                Return strDelRet
            End If
            strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, strPrdId, StrAccountId)
            ' Here a "-1" from FnDeleteVendor leads to E001 and a rollback, while any other value
            ' removes the pending entries, reports P002 and commits; both paths return status
            ' "-1".
            If strLclRet(0) = "-1" Then
                strDelRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrKey, strlang)
                strDelRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            strDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strDelRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the branch name and seller code for StrBrId and strSellerCode. On "-1" it writes
    ''' them into DBrID and DSellerCode in row 0 of LON_tInstEnt. Both columns are added to
    ''' FAM_tMasterCreation together, based only on whether DBrID exists.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet) As Object
        Dim dsDescr As DataSet
        Dim strDescRet() As String
        Try
            dsDescr = New DataSet
            strDescRet = objdal.FnGetDesc(strUnqID, StrBrId, strSellerCode)
            If strDescRet(0) = "-1" Then
                dsDescr = objTheDll.FnXMLToDS(strDescRet(1), "")
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsDescr.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsDescr.Tables(0).Rows(0)("SellerCode")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim colValues As Collection
            Dim colParams As New Collection
            colValues = New Collection
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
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
                colParams.Add("@P_PrdID")
                colValues.Add(strPrdId)
            End If
            ' The component is initialised right before the list call.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colValues, colParams)
            Dim strListXml As String = objTDll.FnDSToXML(DsObj)
            Return strListXml
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Recomputes the guarantee expiry date: it sends DateOfInstall and GuranteePeriod from
    ''' TBLCONTROL to FnGetDescFld1 and writes the GuranteeExpDate it returns into row 0. Both
    ''' inputs must be non-null, because CStr fails on DBNull.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object
        Dim dsDescFld As DataSet
        Try
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrDateofinstall = CStr(dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInstall"))
            StrGuranteePeriod = CStr(dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteePeriod"))
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            strLclRet = objdal.FnGetDescFld1(strUnqID, StrDateofinstall, StrGuranteePeriod)
            dsDescFld = objTDll.FnXMLToDS(strLclRet(1), "")
            dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteeExpDate") = dsDescFld.Tables(0).Rows(0)("GuranteeExpDate")
            ' Element 0 keeps the status returned by FnGetDescFld1.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Adds TBLOMTASK rows for the dependent-detail controls. Flag order is enable, visible,
    ''' read-only, row-hide, clear. It expects TBLOMTASK to already exist with its columns, as
    ''' FntaskMember creates it. Example: strmode "H" with strCons "I" gives each control ENABLE n,
    ''' VISIBLE y, READONLY y, ROWHIDE n, CLEARCTL n.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            ' "U" and "H" are treated the same as a read-only mode; any other value, including "",
            ' counts as editable.
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            ' Mode "AM" additionally shows TXTConstCode and TXTPrdID as enabled, visible and
            ' read-only.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
            End If
            If strmode <> "ReadOnly" Then
                ' strCons "I" shows the controls, and any other value hides their rows.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If
            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and fills it for the member-detail controls, according to
    ''' the customer type and mode. "Mem" shows them, with the repatriation group visible only when
    ''' WhetherRepatriate is "Yes". "NonMem" hides them all whatever the mode, and any other type
    ''' adds no control rows.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim colTask As DataColumnCollection
        Dim drTask As DataRow
        Dim strMemDet As String
        Try
            ' DataTableCollection.Remove throws ArgumentException when the table is absent, so ds
            ' must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' One empty row is added before the columns exist. FnTaskGroup with IsNewDataRow True
            ' then appends after it, so row 0 stays without a control ID.
            drTask = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(drTask)
            colTask = ds.Tables("TBLOMTASK").Columns
            With colTask
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            strMemDet = ""
            If strCusType = "Mem" Then
                strMemDet = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strMemDet = "HideMemDet"
            Else
                strMemDet = ""
            End If
            ' "U" and "H" count as read-only, as in Fntask.
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            If strMemDet = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    ' Reads row 0 of CUS_tShrAcctMst, so that table must have at least one row in
                    ' the "Mem" case.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                Else
                    FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        ' In editable mode the repatriation fields stay enabled but hidden, with
                        ' their rows hidden too.
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                End If
            ElseIf strMemDet = "HideMemDet" Then
                ' Non-members get every member field hidden, with row-hide set.
                FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Must be set before any public method is called, because every parse of the request XML uses
    ''' it.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next value of a sequence. When GetCurrentValue returns "", the sequence is first
    ''' initialised with the fixed arguments shown, and the first value is taken with the given
    ''' prefix and suffix. Otherwise the next value is taken for strlocation, and prefix and suffix
    ''' are not passed. The value is read from the "Value" column of the first returned row.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strCurVal, strNextVal As String
            With objseq
                strCurVal = .GetCurrentValue(strUnqID, Purpose, "")
                If strCurVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return CStr(objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0)("Value"))
                End If
                strNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                Return CStr(objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0)("Value"))
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one TBLOMTASK row for a control. With IsNewDataRow it appends a row; otherwise it
    ''' overwrites the last row, and on an empty table that index is -1 and raises an exception.
    ''' Flags left at Nothing are written as "". Example: three existing rows and FnTaskGroup(ds,
    ''' "X", "y"c, "n"c, , , , , True) fills row 3 with CTLID X, ENABLE y, VISIBLE n and the other
    ''' columns "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False) As Object
        Try
            Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drNew As DataRow
            If IsNewDataRow Then
                intRow = intRow + 1
                ' intRow equals Rows.Count at this point, so the check always holds and exactly
                ' one row is appended per call.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    drNew = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRow)("CTLID") = CtlID
            ' An omitted Char parameter is Chr(0), which is what this comparison detects.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = ""
            End If
            ' An empty FocusToCtlID also compares equal to Nothing, and both give "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen as a draft in its own transaction under strUnqID. An empty HDU_PK_ID
    ''' inserts a new draft, filed under the menu, strScrMnVal and StrBrId; otherwise the existing
    ''' draft with that key is updated. "0" rolls back with P026, and any other result commits with
    ''' P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim strDraftRet(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' strTxnFlg records an open transaction, so the Catch block rolls back only when
            ' neither commit nor rollback has already run.
            strTxnFlg = "Y"
            With objdraft
                If dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                    strDraftRet = .FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrBrId, "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                Else
                    strDraftRet = .FnUpdateDraft(strUnqID, CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")), "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                End If
            End With
            If strDraftRet(0) = "0" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "Process", objTDll.FNReadResource("P026", strlang, "MSG"), "")
            Else
                objtxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "Process", objTDll.FNReadResource("P005", strlang, "MSG"), "")
            End If
            ' Element 0 keeps the draft call's status, and element 1 becomes the rebuilt screen
            ' XML with the message.
            strDraftRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strDraftRet
        Catch
            If strTxnFlg = "Y" Then objtxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Takes the next sequence value and passes it back through SetNextValue. When that reports
    ''' Changed other than "0", the value it returns is used instead. If GetNextValue yields no
    ''' table or no row, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchId As String) As Object
        Dim dsNext, dsSetVal As DataSet
        Try
            dsNext = New DataSet
            dsSetVal = New DataSet
            Dim strValue As String
            With objseq
                dsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchId), "")
                If dsNext.Tables.Count > 0 Then
                    If dsNext.Tables(0).Rows.Count > 0 Then
                        strValue = CStr(dsNext.Tables(0).Rows(0)("Value"))
                        dsSetVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBranchId), "")
                        If dsSetVal.Tables(0).Rows(0)("Changed") <> "0" Then strValue = CStr(dsSetVal.Tables(0).Rows(0)("Value"))
                        Return strValue
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value without setting it; it returns Nothing when no row comes back
    ''' and assumes at least one table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchId As String) As Object
        Dim dsNext As DataSet
        Try
            dsNext = New DataSet
            Dim strValue As String
            With objseq
                dsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchId), "")
                If dsNext.Tables(0).Rows.Count > 0 Then
                    strValue = CStr(dsNext.Tables(0).Rows(0)("Value"))
                    Return strValue
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of an address XML and returns it in
    ''' attribute format. For "NC"/"GC" the record is auto-approved by "Auto" when FnChkApprv
    ''' returns "0"; otherwise it is left unapproved and sent to edit. "MC" stamps modifier and
    ''' time, and "A" always marks it approved. Creator and time are stamped in every case.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsAdds As DataSet
        Try
            dsAdds = New DataSet
            Dim strChkRet() As String
            Dim strAttrXml As String
            strChkRet = New String(2) {}
            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strChkRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strChkRet(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these calls only add empty columns.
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
                strChkRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strChkRet(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' In the approve path, a non-"0" approval check still marks the record
                    ' approved but leaves the approver and approval time unset.
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")
            ' The DataSet is serialised in attribute format rather than element format.
            strAttrXml = objTDll.FnXMLInAttrFrmt(dsAdds)
            Return strAttrXml
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets one named column in the given table, chosen by name or index string. A new column gets
    ''' the value in every row. An existing column gets it only in row inti, which is row 0 because
    ''' inti is never assigned. An empty value adds the column but writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0") As Object
        Dim intRow As Integer
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(intRow)(ItmName) = ItmVal.ToString
                Next
            Else
                If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column unconditionally, so a column that already exists raises
    ''' DuplicateNameException; the first table must also have a row 0.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Finds the column by scanning the column names, adds it as a string column if missing, and
    ''' then writes a non-empty value into every row. Unlike FnAssignToDS, an existing column is
    ''' updated in all rows, not only row 0.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0") As Object
        Dim blnFound As Boolean = False
        Try
            Dim intCol As Integer
            For intCol = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intCol).ColumnName = strItmName Then
                    blnFound = True
                    Exit For
                End If
            Next
            If Not blnFound Then DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            For intCol = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(intCol)(strItmName) = strItmVal.ToString
            Next
        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
