' Serves an employee income-tax screen. Each public entry point takes a request XML and unpacks
' its event values and tables through FnAssgnEvToStr and FuncGetXMLString. It then opens a
' connection keyed by strUnqID, calls the income-tax and customer data-layer methods, and returns
' a string array: element 0 is a status ("-1" for success) and element 1 is the response XML from
' FuncSetXMLString. FnSetToDB and FnDeleteFrmDB wrap their writes in a transaction and commit or
' roll back from the statuses they collect; FnFetchFrmDB and FnRtnListItem open a connection
' without one. FnCallFrmUIEvent, Fntask and FntaskMember answer control changes by filling a
' TBLOMTASK table with per-control enable, visible, read-only, row-hide and clear flags through
' FnTaskGroup. Nearly every working value lives in instance fields, so each entry point must parse
' its request before reading them, and one call's values stay on the instance until the next call
' overwrites them.
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports BL_CustInfo = WELNONO.BL_CustInfo
Imports WELNONO.BL_CustInfo
Imports WELNONOFRW.FRW.TTDraft
Imports DAL_CustInfo = WELNONO.DAL_CustInfo
Imports BL_WELNONO = WELNONO.BL_WELNONO
Imports DAL_WELNONO = WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports DAL_Address = WELNONOFRW.FRW.TTParty.DAL_Address
Namespace OM_CustInfo
Public Class OM_IncomeTax
    'object initialization
    Dim objUnAuth As New TTUnAuthorized
    ''' <summary>
    ''' Supplies the connection string, which FnAssgnEvToStr reloads into strconn on every request.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config
    Dim objBL As New clsBL_CustomerMaster
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Data-layer object behind the income-tax and customer reads, writes, deletes and checks;
    ''' calls such as FngetIncomeTax and FuncUpdIncomeTax return an array whose element 0 is the
    ''' status compared against "-1".
    ''' </summary>
    Dim objdal As New DAL_CustInfo.clsDAL_IncomeTax
    ''' <summary>
    ''' Used only by FnRtnListItem, which calls FuncInitComp on it before each list query.
    ''' </summary>
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Converts between DataSet and XML (FnDSToXML, FnXMLToDS, FnXMLInAttrFrmt) and reads localized
    ''' message text by resource key and language.
    ''' </summary>
    Dim objTDll As New StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    ''' <summary>
    ''' Parses request XML into ColnEntVar and a DataSet, and builds the response XML from
    ''' ColnEntVar, a DataSet and the accumulated message string.
    ''' </summary>
    Dim objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Every create, begin, commit, rollback and close call on this object is keyed by strUnqID, so
    ''' all the calls of one request must use the same key.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized

    'Create object for address class
    Dim objadd As New DAL_Address
    'Variable declaration 
    Dim ColnEntVar() As Collection
    'Om_xml variables
    Private _ParentMnuId As String
    ''' <summary>
    ''' Holds the pending-record key (HDU_PK_ID) between reading the request and restoring the
    ''' stored copy in the "U" fetch.
    ''' </summary>
    Dim strKeyID As String
    ''' <summary>
    ''' Declared with upper bound 1, so it has two elements; it is replaced wholesale by the array
    ''' FnGETUnAuth returns.
    ''' </summary>
    Dim strRtn(1) As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Dim strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Dim strCrtdBy, StrMnuId, strerrmsg1 As String
    ''' <summary>
    ''' strOPRTN holds the evOprtnTag value that picks the branch in FnSetToDB and FnFetchFrmDB.
    ''' strerrmsg accumulates messages through FuncAppendMessage until a response is built. strlang
    ''' is the language passed to every FNReadResource call.
    ''' </summary>
    Dim strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN As String
    ''' <summary>
    ''' strUnqID is the per-request connection key built in FnAssgnEvToStr. strScrMnVal is the
    ''' pipe-joined key used for pending-record calls.
    ''' </summary>
    Dim strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm As String
    Dim mode, strconn, strPrdId, StrDispFld, strCusId, StrMsgParam As String
    Dim strscreenxml, StrOprBrId, strPKID, StrBrId, strtxnflag As String
    ''' <summary>
    ''' StrCommitFld starts each write at "-1"; any failing step sets it to "0", and that value
    ''' decides commit or rollback.
    ''' </summary>
    Dim strchecksum, StrCommitFld, stradd, SelectedItems, StrChrgID, strapprove As String
    Dim strScrID As String
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' ds receives the event parse in FnAssgnEvToStr and dsRtn receives the screen parse; each
    ''' entry point reuses or reassigns both.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd As New DataSet
    Dim dsreturn As New DataSet
    Dim DRW, dradd As DataRow
    ''' <summary>
    ''' Each array declared with upper bound 2 has three elements, but this class reads and writes
    ''' only index 0 (status) and index 1 (XML).
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2) As String
    Dim strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' Shared loop counters: FnCallFrmUIEvent uses inti and FnDeleteFrmDB uses IntVald.
    ''' </summary>
    Dim inti, IntVald As Integer

    ''' <summary>
    ''' Returns the screen's initial response. The request is parsed once through FnAssgnEvToStr,
    ''' into dsTemp, which also sets the event fields and strUnqID. It is parsed again into dsRtn,
    ''' which is sent back unchanged with status "-1" and strerrmsg. Exceptions are rethrown to the
    ''' caller.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsTemp As New DataSet
            Dim strInitRet(2) As String
            ' Names the DataSet that receives the event parse before FnAssgnEvToStr fills it.
            dsTemp.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, dsTemp)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' A connection is opened under strUnqID and closed straight away with no query
            ' between. strUnqID is valid here only because FnAssgnEvToStr ran above.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            strInitRet(0) = "-1"
            strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strInitRet
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites this backing field with the request's evScrId, so a value set through
    ''' this property is replaced on every save.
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
    ''' Loads the request's event values into the shared fields every entry point relies on. It
    ''' parses strXML into the ColnEntVar field and dsEvent, reloads strconn, then reads the menu,
    ''' user, date-time, language, operation tag, branch and screen ids from ColnEntVar. It writes
    ''' to the ColnEntVar field directly; every caller here passes that same field as Coln.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEvent As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEvent, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The connection key joins user, menu and date-time and then removes all spaces. For
            ' example, user "u7", menu "m3" and date-time "t 9" give "u7m3t9". Two requests with
            ' the same three texts therefore get the same key.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Set DB"
    ''' <summary>
    ''' Saves the income-tax record inside one read-committed transaction, with the work chosen by
    ''' operation tag. "NC" or "GC" queues a pending copy and inserts; "MC" calls FuncUpdIncomeTax;
    ''' "A" calls FnDelAuthRec and then FnAppIncTax. Each branch commits when its data-layer status
    ''' is "-1" and rolls back otherwise, then returns the status and the response XML of dsRtn. The
    ''' Finally block closes the connection on every exit, including a rethrown exception.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim dsDel As New DataSet
            Dim DsAuth As New DataSet
            Dim dsunauth, DsSelunauth As New DataSet
            Dim dssupd1, dssnew1 As New DataSet
            Dim strdescdetls As String = ""
            ' strtxnflag is the flag the Finally block tests before rolling back; each save starts
            ' it at "0".
            strtxnflag = "0"
            ' Starts by assuming success; in this method only the pending-copy insert in the
            ' "NC"/"GC" branch can lower the flag to "0".
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TBLCONTROL row 0 must carry BranchId and EmpNo, read before the transaction begins,
            ' and later DEmpNo and TaxID. A missing table, row or column throws.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            Dim Strempno As String = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")

            strTblName = dsRtn.Tables(0).TableName
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' The screen id, not the menu id, becomes the parent menu key for the pending-record
            ' calls; when it is empty, the "NC"/"GC" branch skips queueing entirely.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            Dim strEmpCusId As String
            strEmpCusId = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            Dim strAccessDt As String
            strAccessDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' The pending-record key joins the two employee numbers with "|"; for example EmpNo
            ' "E10" and DEmpNo "E20" give "E10|E20".
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("DEmpNo")
            Dim strAccessBy As String
            strAccessBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            Dim strTaxid As String
            strTaxid = dsRtn.Tables("TBLCONTROL").Rows(0)("TaxID")
            ' The branch id passed to the pending-record calls is fixed at "1", replacing the
            ' evBrId value FnAssgnEvToStr stored.
            StrOprBrId = "1"
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' The XML stored with the pending copy comes from the event-parse DataSet ds, not
                ' from the screen DataSet dsRtn that the insert below receives.
                strXml = objTDll.FnDSToXML(ds)
                If _ParentMnuId <> "" Then
                    ' A pending copy is inserted only when the fetch reports "0". Any other fetch
                    ' status skips the insert and leaves StrCommitFld at "-1".
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strEmpCusId, strAccessBy, strAccessDt, strXml)
                        If Ret(0) <> "-1" Then StrCommitFld = "0"
                    End If
                End If
                Dim sXml As String
                sXml = objTDll.FnDSToXML(dsRtn)
                ' The insert runs whether or not queueing succeeded. For example, a queue status
                ' of "0" with an insert status of "-1" still ends in rollback and a returned
                ' status of "0".
                strLclRet = objdal.FngetIncomeTax(strUnqID, Strempno, sXml)
                ' In this module a status of "-1" marks success. The work is committed only on
                ' "-1" of the insert and the queue, and rolled back on any other value.
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' The "NC"/"GC" branch returns here; the shared return below serves "MC", "A" and
                ' any other tag.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "MC" Then
                Dim strModXml As String
                strModXml = objTDll.FnDSToXML(dsRtn)
                ' The update is keyed by employee number and TaxID and has no pending-copy step,
                ' so its status alone decides commit or rollback.
                strLclRet = objdal.FuncUpdIncomeTax(strUnqID, Strempno, strTaxid, strModXml)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            ElseIf strOPRTN = "A" Then
                ' TBLCONTROLDEF row 0 must hold HDU_PK_ID. The pending record is deleted before
                ' the approval call, under the same strUnqID as the open transaction.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                objdal.FnDelAuthRec(strUnqID, strPKID)
                Dim strAppXml As String
                strAppXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnAppIncTax(strUnqID, Strempno, strAppXml)
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E014", "ERROR", objTDll.FNReadResource("E014", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            End If

            ' For a tag that matches no branch, nothing is committed or rolled back here, and
            ' StrRet(0) keeps whatever an earlier call on this instance left in it.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Closes the connection on every path, including after a rethrown exception.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Runs FnCusChkBOChildApproval for the share account and reports problems through the ByRef
    ''' strLclRet. The branch comes from CUS_tCusMst and the product and account from
    ''' CUS_tShrAcctMst, row 0 of each. The business date comes from ColnEntVar, so FnAssgnEvToStr
    ''' must already have run on this instance.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            ' StrRet and inti here are locals that hide the class fields of the same names.
            Dim StrRet(2) As String
            Dim inti As Integer
            Dim strAccessDt, StrAcctID, StrDeathXml As String
            strAccessDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            StrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            StrRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrAcctID, strAccessDt)
            ' When the caller's status is already "0", its message XML seeds strerrmsg, so the
            ' check's messages are appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            Dim dsCusApproval As New DataSet
            ' A check status of "0" means StrRet(1) holds rows with ERRORNO and VALUE columns.
            ' Each row adds one ERROR message whose resource text has VALUE filled in, so two rows
            ' append two messages and strLclRet(1) ends up holding both.
            If StrRet(0) = "0" Then
                dsCusApproval = objTDll.FnXMLToDS(StrRet(1), "")
                For inti = 0 To dsCusApproval.Tables(0).Rows.Count - 1
                    strLclRet(0) = StrRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dsCusApproval.Tables(0).Rows(inti)("ERRORNO"), strlang, "MSG")
                    Dim strMsg As String = clsXMLMessage.FnAssgnMsgParam(dsCusApproval.Tables(0).Rows(inti)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsCusApproval.Tables(0).Rows(inti)("ERRORNO"), "ERROR", strMsg, "")
                    strLclRet(1) = strerrmsg
                Next

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Fetch DB"
    ''' <summary>
    ''' Loads data for the screen by operation tag over a plain connection with no transaction. "M"
    ''' or "V" copies the stored income-tax record into the control row, "U" rebuilds the screen
    ''' from its pending copy, and "N" assigns a new TaxID. "G", "H" and any other tag do no
    ''' tag-specific work. "M", "V" and "U" return their own response built from ds; the rest fall
    ''' through to a response built from dsRtn.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsShare As DataSet
            Dim drMem As DataTable
            Dim dsMem As New DataSet
            Dim strAccessDt, strEndDt, strTaxID As String
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TBLCONTROL row 0 needs BranchId, EmpNo, StDt, EndDt and TaxID, and TBLCONTROLDEF row
            ' 0 needs HDU_PK_ID; otherwise this throws before any connection opens.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            strCusId = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Here the pending-record key is branch then employee, for example "B1|E10".
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strAccessDt = dsRtn.Tables("TBLCONTROL").Rows(0)("StDt")
            strEndDt = dsRtn.Tables("TBLCONTROL").Rows(0)("EndDt")
            strTaxID = dsRtn.Tables("TBLCONTROL").Rows(0)("TaxID")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Or strOPRTN = "V" Then
                Dim DsObj As DataSet
                'Maker mode execution
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The fetch is keyed by employee number and TaxID from the request. On status
                ' "-1", element 1 holds the record XML, and row 0 of its first table supplies the
                ' seven copied fields.
                strLclRet = objdal.FnFetchIncomeTax(strUnqID, strCusId, strTaxID)
                If strLclRet(0) = "-1" Then
                    Dim DsObject As DataSet
                    Dim dsmake As New DataSet
                    Dim dsModify As New DataSet
                    DsObject = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' "TBLControl" still finds the TBLCONTROL table, because DataSet table lookup
                    ' by name ignores case when only one table matches. The copy goes into ds, the
                    ' event parse, which is what this branch returns.
                    With ds.Tables("TBLControl").Rows(0)
                        .Item("TaxID") = DsObject.Tables(0).Rows(0)("TaxID")
                        .Item("MonDed") = DsObject.Tables(0).Rows(0)("MonDed")
                        .Item("Balance") = DsObject.Tables(0).Rows(0)("Balance")
                        .Item("StDt") = DsObject.Tables(0).Rows(0)("StDt")
                        .Item("EndDt") = DsObject.Tables(0).Rows(0)("EndDt")
                        .Item("CurrnInst") = DsObject.Tables(0).Rows(0)("CurrnInst")
                        .Item("TotInst") = DsObject.Tables(0).Rows(0)("TotInst")
                    End With
                End If
                Dim dsShareMem As New DataSet
                ' Fetch status "0" becomes response status "1" with the V017 validation message.
                ' Every other status becomes "-1", but the fields were copied only when the status
                ' was "-1".
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                Dim strCusTyp As String
                strCusTyp = "TaxID"
                ' The new TaxID is the literal text "TaxID" followed by the next "TaxID" sequence
                ' value, so a value of "15" gives "TaxID15". It is written into dsRtn, which the
                ' shared return at the end sends back.
                dsRtn.Tables("TBLCONTROL").Rows(0)("TaxID") = strCusTyp + FnGetAutoNum(strUnqID, "TaxID", "")
                RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                StrRet(0) = "-1"
            ElseIf strOPRTN = "G" Then
            ElseIf strOPRTN = "U" Then
                Dim dsData As New DataSet

                ' The key is read from ds, the event parse, before ds is replaced by the stored
                ' copy.
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                If strRtn(0) = "-1" Then
                    dsData = objTDll.FnXMLToDS(strRtn(1), "")
                    ' The stored screen XML sits in the first column of the first row returned. ds
                    ' is rebuilt from it, so every table in this branch's response comes from the
                    ' pending copy.
                    ds = New DataSet
                    ds = objTDll.FnXMLToDS(dsData.Tables(0).Rows(0)(0), "")
                    ' The requested key overwrites whatever key the stored copy carried, so the
                    ' response refers to the record that was asked for.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                    With ds.Tables("TBLCONTROL").Rows(0)
                        ' The control row is refilled from row 0 of the restored copy's first
                        ' table, whichever table that is.
                        .Item("DEmpNo") = ds.Tables(0).Rows(0)("DEmpNo")
                        .Item("EmpNo") = ds.Tables(0).Rows(0)("EmpNo")
                        .Item("BranchID") = ds.Tables(0).Rows(0)("BranchID")
                        .Item("StDt") = ds.Tables(0).Rows(0)("StDt")
                        .Item("EndDt") = ds.Tables(0).Rows(0)("EndDt")
                        .Item("MonDed") = ds.Tables(0).Rows(0)("MonDed")
                        .Item("Balance") = ds.Tables(0).Rows(0)("Balance")
                        .Item("CurrnInst") = ds.Tables(0).Rows(0)("CurrnInst")
                        .Item("TotInst") = ds.Tables(0).Rows(0)("TotInst")
                    End With
                    With ds.Tables("TBLCONTROLDEF").Rows(0)
                        .Item("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    End With
                End If

                ' Same status mapping as the "M"/"V" branch: a failed pending fetch returns "1"
                ' with V017, and a found copy returns "-1".
                If Not strRtn(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If

            ElseIf strOPRTN = "H" Then

            End If
            ' Before the shared return, the task name in ColnEntVar becomes "ChkLstBoxLoad". The
            ' response is built from ColnEntVar for "N", "G", "H" and unmatched tags.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection opened above on every exit path.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Removes a customer master record and its pending records inside one read-committed
    ''' transaction. When FnCusMstAppChk reports "-1", child records are checked first, and any
    ''' child found blocks the removal with one validation message per child. Otherwise, or when no
    ''' child exists, pending records are removed and then FnDelCusMst runs. The returned status is
    ''' "-1" only when every step succeeded and the work was committed; element 1 is the response
    ''' XML.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim rowData As DataRow
            Dim strkeyFlds, ErrMsg As String
            Dim DelStatus(2), strAuthStatus(2) As String
            DelStatus(0) = "-1"
            strAuthStatus(0) = "-1"
            Dim ErrTable As New DataSet

            Dim strReturn, strReturn1, strgetApprove As String
            strgetApprove = "-1"
            StrCommitFld = "-1"

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Branch and customer ids come from row 0 of the first table, which must have BrId and
            ' CusID columns; CUS_tCusMst row 0 must also have MemLName.
            StrBrId = ds.Tables(0).Rows(0)("BrId")
            strCusId = ds.Tables(0).Rows(0)("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The pending-record key joins branch and customer, for example "B1|C100".
            strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' From here on strXml holds the serialized ds, not the original request, and that is
            ' what FnDelCusMst receives.
            strXml = objTDll.FnDSToXML(ds)


            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.bkReadCommitted)
            ' tranmode1 True tells the Finally block that a transaction is open. It is cleared
            ' right after the commit or rollback below, so the Finally block does not roll back a
            ' second time; it stays True if an exception is thrown in between.
            tranmode1 = True
            '---------------Checks the Record Is Checker Approved or not---------------
            strReturn1 = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            ' Only "-1" leads through the child check; any other result skips it and goes straight
            ' to removal in the Else branch.
            If strReturn1 = "-1" Then
                DelStatus = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                ' The same failed status is tested twice: first to block the commit, then to turn
                ' the child list into messages.
                If Not DelStatus(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If Not DelStatus(0) = "-1" Then
                    ErrTable = objTDll.FnXMLToDS(DelStatus(1), "")
                    ' Each child row becomes one VALIDATION message with its VALUE filled into the
                    ' resource text. DelStatus(1) is rebuilt on every pass, so after three rows it
                    ' holds a response with all three messages.
                    For IntVald = 0 To ErrTable.Tables(0).Rows.Count - 1
                        ErrMsg = objTDll.FNReadResource(ErrTable.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        Dim strMsgPrm As String = clsXMLMessage.FnAssgnMsgParam(ErrTable.Tables(0).Rows(IntVald)("VALUE"), ErrMsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, ErrTable.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strMsgPrm, "")

                        DelStatus(0) = "0"
                        DelStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' Pending records are removed first, and FnDelCusMst runs only when that
                    ' removal reports "-1".
                    DelStatus = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not DelStatus(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If DelStatus(0) = "-1" Then
                        DelStatus = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If Not DelStatus(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If DelStatus(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            DelStatus(0) = "-1"
                            DelStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' When FnDelCusMst fails, its element 1 replaces strerrmsg entirely,
                            ' dropping any messages collected earlier in this request.
                            strerrmsg = DelStatus(1)
                            DelStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        ' DelStatus(0) is set to "1" here, yet the caller sees "0", because the
                        ' returned status is taken only from StrCommitFld below.
                        DelStatus(0) = "1"
                        DelStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If
                End If

            Else
                ' Same removal sequence as above, reached when FnCusMstAppChk returns anything
                ' other than "-1".
                DelStatus = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If Not DelStatus(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If DelStatus(0) = "-1" Then
                    DelStatus = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If Not DelStatus(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If DelStatus(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        DelStatus(0) = "-1"
                        DelStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = DelStatus(1)
                        DelStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    DelStatus(0) = "1"
                    DelStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

            End If

            ' StrCommitFld stays "-1" only if no step reported failure. For example, a failed
            ' pending-record removal sets it to "0", and the work is rolled back.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                tranmode1 = False
                strAuthStatus(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                tranmode1 = False
                strAuthStatus(0) = "0"
            End If
            strAuthStatus(1) = DelStatus(1)

            Return strAuthStatus
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back when an exception left the transaction open (tranmode1 still True); the
            ' connection is then closed on every path.
            If tranmode1 = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "List Item Populate of List Box"
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim XMLDS As String
        Dim oCollPara As New Collection
        Dim OCollValue As New Collection
        Dim oDS As New DataSet
        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' An existing PrdID value is used as it is; a null value or an empty
                ' CUS_tShrAcctMst gives "Manual". When the PrdID column is missing, strPrdId keeps
                ' whatever an earlier call on this instance left in it.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else : strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else : strPrdId = "Manual"
                    End If
                End If
                ' Parameter names and values travel in two parallel collections, so the Nth name
                ' pairs with the Nth value; add them together.
                oCollPara.Add("@P_PrdID")
                OCollValue.Add(strPrdId)
            End If

            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, OCollValue, oCollPara)

            XMLDS = objTDll.FnDSToXML(DsObj)
            Return XMLDS
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "User Event InterFace"

    ''' <summary>
    ''' Handles a change in one screen control, chosen by ctrlname. "TXTConstCode" looks up the
    ''' constitution code, "CBOCustomerType" redraws the member controls, and "TXTPrdID" checks the
    ''' product and loads its share type and charges. Each successful path rebuilds TBLOMTASK in
    ''' dsRtn, and each failed lookup adds a V002 message naming the field's caption. The result is
    ''' the strLclRet field, with element 1 replaced by the response XML of dsRtn.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim strRetFuncVld(2) As String
        Dim dsLocal As New DataSet
        Dim Strmc_constcode As Object
        Try
            ' strLclRet is an instance field, so its status is reset to "-1" at the start of each
            ' event.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Row 0 of both CUS_tCusMst and CUS_tShrAcctMst must exist with BrID, CusID, ConstCode
            ' and PrdID, whatever the control name.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
            Dim strConsType As String
            Strmc_constcode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If Strmc_constcode <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, Strmc_constcode)
                ' An empty lookup result is treated as an invalid code and routed to the V002
                ' message.
                If strLclRet(1) = "" Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    dsLocal = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' Only "Individual" maps to "I". Every other ConstType maps to "O", which in
                    ' the editable mode used here gives the row-hidden layout in Fntask.
                    If dsLocal.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strConsType = "I"
                    Else : strConsType = "O"
                    End If
                    ' ConstypeHdn is the value the TXTPrdID path reads to choose the constitution;
                    ' that path does no constitution lookup of its own.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsLocal.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run before Fntask: it drops and recreates TBLOMTASK,
                    ' discarding earlier rows, and Fntask then appends its own. When CustomerType
                    ' is neither "Member" nor "Non Member", the table is not reset and Fntask
                    ' appends to whatever it already holds.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    ' The mode is left empty, so Fntask uses its editable layouts.
                    Fntask(dsRtn, , strConsType)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    ' The message text is resource V002 with the caption of CUS_tCusMst.ConstCode
                    ' from the caption XML filled in.
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strMsgPrm As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgPrm, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                ' A customer-type change always uses the individual layout "I", without reading
                ' ConstypeHdn.
                Fntask(dsRtn, , "I")
            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                ' strLclRet is replaced by the array FuncIsValidProduct returns, so its status now
                ' comes from the data layer.
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    Dim dsAcc As New DataSet
                    dsAcc = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                    ' When the share-type lookup returns no table, the fields and layout are left
                    ' as they were, but the charges are still loaded.
                    If dsAcc.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsAcc.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsAcc.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strConsType = "I"
                        Else : strConsType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, , strConsType)
                    End If
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        ' Charge IDs replace whatever ChargeId already holds, with "|"
                        ' after every ID except the last; for example rows "C1", "C2" and "C3" give
                        ' "C1|C2|C3".
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")

                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    ' Any product that passes the check gets status "-1", whatever the charge
                    ' lookup returned.
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim strMsgPrm As String = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgPrm, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If

            ' Element 1 is overwritten here on every normal return, so messages reach the caller
            ' only through strerrmsg, not through earlier assignments to strLclRet(1).
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "Task Management"

    ''' <summary>
    ''' Appends one TBLOMTASK row for each of 17 dependent-detail controls, with flags chosen by
    ''' mode and constitution. "U" and "H" mean read-only, and "AM" first adds editable rows for
    ''' TXTConstCode and TXTPrdID. In each FnTaskGroup call the flags are, in order: enable,
    ''' visible, read-only, row-hide, clear. Rows land in the caller's DataSet, a reference type,
    ''' even though it is passed ByVal; ds must already contain TBLOMTASK with its columns.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim strcusType As String
            Dim bAppendMode As Boolean = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", IsNewDataRow:=True)
            End If
            ' Any mode other than "ReadOnly", including "" and "AM", takes the editable layouts.
            If Not strmode = "ReadOnly" Then

                ' Only "I" selects the shown layout; any other value hides every row. For example,
                ' Fntask(ds, , "O") writes enable "n", visible "n", read-only "n", row-hide "y"
                ' and clear "n" for each control.
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", IsNewDataRow:=True)

                Else


                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", IsNewDataRow:=True)

                End If


            Else

                ' In the read-only layouts, "I" leaves each control visible but read-only, and any
                ' other value makes it read-only and row-hidden.
                If strCons = "I" Then

                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", IsNewDataRow:=True)

                Else


                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", IsNewDataRow:=True)

                End If


            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Resets TBLOMTASK and fills it with the member-account control rows. "Mem" shows the account
    ''' controls, editable unless the mode is "U" or "H", and shows the six repatriation controls
    ''' only when WhetherRepatriate is "Yes". "NonMem" hides the eleven account controls, and any
    ''' other type leaves only the blank starting row. The incoming ds must already contain
    ''' TBLOMTASK, because DataTableCollection.Remove throws when the named table is absent.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim bAppendMode As Boolean = False
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Dim drow As DataRow = ds.Tables("TBLOMTASK").NewRow
            ' The blank row is added before any column exists, and adding the columns afterwards
            ' gives it DBNull in each. FnTaskGroup appends with IsNewDataRow, so this row stays
            ' blank at index 0 and the first control lands at index 1.
            ds.Tables("TBLOMTASK").Rows.Add(drow)
            With ds.Tables("TBLOMTASK").Columns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strmem As String = ""
            If strCusType = "Mem" Then
                strmem = "ShowMemDet"

            ElseIf strCusType = "NonMem" Then
                strmem = "HideMemDet"
            Else
                strmem = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmem = "ShowMemDet" Then


                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", IsNewDataRow:=True)

                    ' CUS_tShrAcctMst row 0 must exist with WhetherRepatriate; any value other
                    ' than "Yes", including an empty one, hides the repatriation rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", IsNewDataRow:=True)

                    End If
                Else
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", IsNewDataRow:=True)

                    End If
                End If
            ElseIf strmem = "HideMemDet" Then
                ' Non-members get these controls enabled but invisible and row-hidden, with no
                ' check of mode or repatriation.
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", IsNewDataRow:=True)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Schema XML passed to every FuncGetXMLString call and copied to objBL in FnFetchFrmDB;
    ''' parsing receives whatever this holds when an entry point runs.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    ''' <summary>
    ''' Caption XML from which V002 messages take the field caption; FnFetchFrmDB also copies it to
    ''' objBL.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property




    ''' <summary>
    ''' Returns the next value of the Purpose sequence, creating the sequence first when
    ''' GetCurrentValue returns an empty string. A newly created sequence is asked for its next
    ''' value with the given prefix and suffix; an existing one is asked with strlocation instead.
    ''' Either way the result is the Value column of the first row in the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strGtDsOut As String
            Dim strSetDsOut As String
            With objseq
                strGtDsOut = .GetCurrentValue(strUnqID, Purpose, "")
                If strGtDsOut = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strSetDsOut = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    FnSeqNoGen = objTDll.FnXMLToDS(strSetDsOut, "").Tables(0).Rows(0).Item("Value")
                Else
                    strSetDsOut = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = objTDll.FnXMLToDS(strSetDsOut, "").Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control directive into TBLOMTASK. With IsNewDataRow True, a row is appended at
    ''' index Count and filled. With False, the last row is overwritten (with three rows, row 2 is
    ''' replaced), and an empty table throws. A flag left at its default of Nothing, the zero Char,
    ''' is written as an empty string; callers pass strings such as "y", and the Char parameter
    ''' keeps their first character.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet,
                             ByVal CtlID As String,
                             Optional ByVal yRnEnable As Char = Nothing,
                             Optional ByVal yRnVisible As Char = Nothing,
                             Optional ByVal yRnReadOnly As Char = Nothing,
                             Optional ByVal yRnRowHide As Char = Nothing,
                             Optional ByVal yRnClearCtl As Char = Nothing,
                             Optional ByVal FocusToCtlID As String = Nothing,
                             Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intRowCnt As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                intRowCnt = intRowCnt + 1
                ' intRowCnt equals the row count at this point, so the test holds and a new row is
                ' added on every IsNewDataRow call.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCnt Then
                    Dim dr As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("CTLID") = CtlID

            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("CLEARCTL") = ""
            End If

            ' In VB, a String compared with Nothing also matches "", so both an absent and an
            ' empty focus target write "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
 
    ''' <summary>
    ''' Takes the next value of the sequence for strPurpose and the branch, then submits it through
    ''' SetNextValue. When the reply's Changed column is not "0", the reply's Value replaces it.
    ''' Returns Nothing when the first reply has no table or no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim dsTemp, dsTemp1 As DataSet
            dsTemp = New DataSet
            dsTemp1 = New DataSet
            Dim strCnt As String
            With objseq
                dsTemp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")

                If dsTemp.Tables.Count > 0 Then
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        strCnt = dsTemp.Tables(0).Rows(0)("Value")
                        dsTemp1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strCnt, strPurpose, "", strBranchID), "")
                        If dsTemp1.Tables(0).Rows(0)("Changed") <> "0" Then
                            strCnt = dsTemp1.Tables(0).Rows(0)("Value")
                        End If
                        Return strCnt
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the next sequence value for strPurpose and the branch without calling SetNextValue.
    ''' The reply must contain at least one table. With no row the function returns Nothing, so
    ''' FnFetchFrmDB's new TaxID would be just "TaxID".
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim dsTemp, dsTemp1 As DataSet
            dsTemp = New DataSet
            dsTemp1 = New DataSet
            Dim strCnt As String
            With objseq
                dsTemp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")

                If dsTemp.Tables(0).Rows.Count > 0 Then
                    strCnt = dsTemp.Tables(0).Rows(0)("Value")
                    Return strCnt
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of the given XML and returns the result
    ''' of FnXMLInAttrFrmt. For "NC" or "GC", a FnChkApprv status of "0" sets LSTAPPRVDBY "Auto" and
    ''' APPROVE "Y"; any other status sets APPROVE "N" and SENDTOEDIT "Y". "MC" writes only the
    ''' modifier and date, and "A" sets APPROVE "Y" in both cases. StrMnuId must already have been
    ''' set by FnAssgnEvToStr.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsUna As DataSet
            dsUna = New DataSet
            Dim dtaddr As DataTable
            dtaddr = New DataTable
            Dim strAddsRet As String
            Dim strAuthet(2) As String

            dsUna = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strAuthet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAuthet(0) = "0" Then
                    Call FnAssignToDS(dsUna, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsUna, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsUna, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsUna, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsUna, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS writes nothing for an empty value, so these empty approver and
                    ' reject values leave existing cells unchanged, or DBNull in a newly added
                    ' column.
                    Call FnAssignToDS(dsUna, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsUna, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsUna, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsUna, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsUna, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(dsUna, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsUna, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsUna, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(dsUna, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsUna, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then
                strAuthet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAuthet(0) = "0" Then
                    Call FnAssignToDS(dsUna, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsUna, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsUna, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsUna, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsUna, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Call FnAssignToDS(dsUna, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsUna, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsUna, "SENDTOEDIT", "N", "ITEMDET")
                End If
                Call FnAssignToDS(dsUna, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsUna, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsUna, "SUBID", SubID, "ITEMDET")
            End If

            ' Creator fields are written for every operation tag, including "MC" and tags that
            ' match no branch; an empty AccessdBy leaves the column as it was.
            Call FnAssignToDS(dsUna, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsUna, "CRTDDT", AccessdDt, "ITEMDET")
            strAddsRet = objTDll.FnXMLInAttrFrmt(dsUna)

            Return strAddsRet
        Catch ex As Exception
            Throw
        End Try


    End Function
    ''' <summary>
    ''' The value goes into every row, of a new or an existing column. An empty value writes
    ''' nothing, so a new column stays DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intcount As Integer
        Try
            ' TblNumber is a String, so the table is looked up by name; callers here pass
            ' "ITEMDET", and the default "0" matches only a table named "0".
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intcount = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intcount)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                ' For an existing column, every row's value is overwritten; for example, three
                ' rows all receive the same ItmVal.
                For intcount = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intcount)(ItmName) = ItmVal.ToString
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column to the first table and writes the value into row 0 only. Unlike
    ''' FnAssignToDS, it writes an empty value too, and adding a column name that already exists
    ''' throws DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Has the same effect as FnAssignToDS: the column is added when absent, then every row
    ''' receives the value unless it is empty. It finds an existing column by scanning names with VB
    ''' string equality instead of Columns.Contains, and StrTblNum, being a String, selects the
    ''' table by name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim colexists As Boolean = False
        Dim intcount As Integer
        Try
            For intcount = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intcount).ColumnName = strItmName Then
                    colexists = True
                    Exit For
                End If
            Next
            If Not colexists Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If

            For intcount = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intcount)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
End Class
End Namespace
