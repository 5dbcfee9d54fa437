' Handles the server side of a house-loan screen whose data arrives and leaves as XML. Each public
' entry point first calls FnAssgnEvToStr, which parses the XML into a DataSet plus the shared
' ColnEntVar collection and fills the shared fields (connection string, user, menu, operation tag,
' connection key) that every later call reads. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB branch on
' the operation tag. They run their data calls on a connection keyed by strUnqID, and write paths
' do so inside a transaction. Each returns a string array: element 0 is a status, where "-1" marks
' success in the checks here, and element 1 is the screen XML with the accumulated messages.
' FnCallFrmUIEvent reacts to control changes and fills a TBLOMTASK table through FntaskMember,
' Fntask and FnTaskGroup, telling the client which controls to enable, show, lock, hide or clear.
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports TTDataAccess.FRW.TTDataAccess.DAComCon
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports DAL_Reports
Imports WELNONOFRW.FRW.TTSeqCreator
Imports OM_Reports.OM_Reports

Namespace OM_CustInfo
Public Class OM_HouseLoan

    ''' <summary>
    ''' objUnAuth and objuna are separate instances of the same pending-authorisation type.
    ''' objUnAuth is used only by the "U" branch of FnFetchFrmDB, and objuna by every other
    ''' authorisation call here.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New BL_CustInfo.clsBL_LoanMaster
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objdal As New DAL_CustInfo.clsDAL_HouseLoan
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction helper. Every call passes strUnqID as the key, so the create,
    ''' begin, commit, rollback and close calls in one method must all see the same strUnqID value.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence generator shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Address persistence. It is called only in the approval path of FnSetToDB, to save the
    ''' rebuilt address rows.
    ''' </summary>
    Private objadd As New DAL_Address

    ''' <summary>
    ''' Environment values (user, menu, business date, operation tag and so on) parsed out of the
    ''' request XML. FnRtnEntColValue reads from it and FuncSetXMLString writes it back into every
    ''' response. Each entry point rebuilds it, and all methods of an instance share it.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ParentMnuId As String

    ''' <summary>
    ''' Holds the FnGETUnAuth result in the "U" branch of FnFetchFrmDB. FnInitPage declares a local
    ''' of the same name that hides this field.
    ''' </summary>
    Dim strRtn(1) As String
    ''' <summary>
    ''' The screen DataSet returned by most entry points. It is refilled from the request XML on
    ''' each call, and because it is a field, its contents carry across calls on one instance.
    ''' </summary>
    Dim dsRtn As New DataSet
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String
    Dim StrBrId As String
    Dim strchecksum As String
    ''' <summary>
    ''' Commit decision for the current write: "-1" means commit, and any failing step sets it to
    ''' "0". Only FnSetToDB and FnDeleteFrmDB reset it to "-1" at their start, so every step that
    ''' can fail must only ever move it to "0".
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    ''' <summary>
    ''' The operation tag taken from evOprtnTag. FnSetToDB, FnFetchFrmDB and FnAssignAddsToDS choose
    ''' their branch from it, and FnSetToDB also passes it on to the data layer.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Connection key built in FnAssgnEvToStr from user id, menu id and date-time with every space
    ''' removed. For example user "U1", menu "M5" and date-time "10 30" give "U1M51030".
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Screen key passed to the pending-authorisation and draft calls. FnSetToDB, FnFetchFrmDB and
    ''' FnDeleteFrmDB each build it from different columns.
    ''' </summary>
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String
    Dim StrDispFld As String
    Dim strCusId As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    ''' <summary>
    ''' "Y" while FnSetToDB has a transaction open in its NF, GF, A or R branch, so that its Finally
    ''' block rolls back if an exception escapes. It is set back to "N" after each explicit commit
    ''' or rollback.
    ''' </summary>
    Dim strtxnflag As String
    Dim strScrID As String
    Dim strKeyID As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim dsBy As New DataSet
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet
    ''' <summary>
    ''' Row reference reused by FnCallFrmUIEvent when it concatenates charge ids onto the
    ''' CUS_tAcctCharges row.
    ''' </summary>
    Dim DRW As DataRow
    Dim dradd As DataRow
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2), RetDesc(2) As String
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti As Integer
    Dim IntVald As Integer
    ''' <summary>
    ''' Prepares the initial screen. It parses the request twice (a local DataSet through
    ''' FnAssgnEvToStr, then the shared dsRtn), stamps the business date into TBLCONTROL.TransDt,
    ''' and opens and closes the keyed connection without running any command in between. It always
    ''' returns "-1" with dsRtn serialised together with the environment and any messages. A failure
    ''' at any step is rethrown unchanged.
    ''' </summary>
    Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim strRtn(2) As String

            ds.DataSetName = "DETAIL"
            ' Must come first: it sets strUnqID and strconn, which the connection calls below
            ' depend on.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' evBusnsDt is the business date from the environment. Writing it before serialising
            ' makes the client see it in TransDt.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("TransDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            strRtn(0) = "-1"
            strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRtn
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
    ''' Parses strXML into DS and into the shared ColnEntVar field (the Coln parameter itself is not
    ''' used), then copies the environment values that the rest of the class reads into fields.
    ''' Every entry point calls it before touching the connection, because strconn and strUnqID are
    ''' set only here. It assigns no return value.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' The connection string comes from configuration, not from the request.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            ' Removing the spaces keeps the key compact. Two requests from the same user and menu
            ' at the same evDateTime produce the same key and so address the same connection
            ' entry.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen according to strOPRTN. NC and GC insert the loan master and register a
    ''' pending-authorisation record, and MC updates it. NF and GF create or update a draft, A
    ''' approves and R rejects. Every branch except MC begins a transaction, and those paths commit
    ''' or roll back according to StrCommitFld or the data-layer status. The result pairs a status
    ''' ("-1" success, otherwise "0" or the data-layer code) with dsRtn re-serialised with messages.
    ''' The Finally block rolls back if strtxnflag is still "Y" and always closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim dsElem As New DataSet
            Dim dsDesc As New DataSet
            Dim dsnew1 As New DataSet
            Dim dsReturn As New DataSet
            Dim strNewCusId As String
            Dim CustomerType As String
            Dim j, x, k, y As Integer
            Dim StrBrCode As String
            Dim strEmp As String
            Dim strUsrId As String
            Dim strlNo As String
            Dim strauto As String
            Dim StrDType As String
            Dim strupdate As String
            Dim dsupd As DataSet
            Dim objds As Object
            Dim addrestr As String
            Dim StrWXml As String
            Dim StrPCB As String
            Dim strloandetail As String
            Dim strPrdId As String

            ' Fixed "0" segment placed inside a new customer id during approval.
            StrPCB = "0"
            StrCommitFld = "-1"
            ' ds receives the request through FnAssgnEvToStr, and dsRtn receives a second parse of
            ' the same XML. Later steps pick one or the other: the unauth XML in NC/GC, the GF
            ' draft and the child checks use ds, while most other steps use dsRtn.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId")
            strEmp = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' This BranchId|EmpNo key is overwritten a few lines below, so the key used by every
            ' later call here is EmpNo|DEmpNo.
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strTblName = dsRtn.Tables(0).TableName
            strloandetail = dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanID")
            ' The parent menu id is taken from evScrId, not evMnuId. An empty value skips the
            ' pending-authorisation step in NC/GC.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            strlNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            ' strBrCode receives the business date value, and that is what FnInsertUnAuth gets in
            ' that argument position.
            strBrCode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Example: EmpNo "E7" and DEmpNo "D7" give "E7|D7".
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("DEmpNo")
            strUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Overrides the evBrId value read in FnAssgnEvToStr. Every pending-authorisation and
            ' draft call below uses branch "1".
            StrOprBrId = "1"

            ' NC and GC share one path: an optional pending-authorisation insert followed by the
            ' loan-master insert, in one transaction.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, CType(4096, UdtTransactionLevel))
                strXml = objTDll.FnDSToXML(ds)
                If _ParentMnuId <> "" Then
                    ' A pending record is inserted only when the lookup returns "0". Any other
                    ' lookup status skips the insert without changing StrCommitFld.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)

                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strlNo, strUsrId, strBrCode, strXml)
                        If Ret(0) <> "-1" Then StrCommitFld = "0"
                    End If
                End If
                StrWXml = objTDll.FnDSToXML(dsRtn)
                ' The whole dsRtn screen goes to the data layer as XML, together with the employee
                ' number and the LoanID.
                strLclRet = objdal.FnInsLoanMst(strUnqID, strEmp, strloandetail, StrWXml)
                ' Commits only if the insert returned "-1" and the pending-authorisation step did
                ' not fail. The success message is logged under id P020 but its text is read from
                ' resource P006.
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)

                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                StrWXml = objTDll.FnDSToXML(dsRtn)

                strLclRet = objdal.FnUpdateHBL(strUnqID, strEmp, strloandetail, StrWXml)
                If (strLclRet(0)) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "NF" Then

                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, CType(4096, UdtTransactionLevel))
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If Not strLclRet(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
                ' The transaction flag is cleared in both outcomes, so the Finally block does not
                ' roll back a second time.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            ElseIf strOPRTN = "GF" Then

                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, CType(4096, UdtTransactionLevel))
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(ds)

                strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If Not strLclRet(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            ElseIf strOPRTN = "A" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, CType(4096, UdtTransactionLevel))
                strtxnflag = "Y"
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The status of this delete is not examined, so its failure alone does not prevent
                ' the commit.
                objdal.FnDelAuthRec(strUnqID, strPKID)
                strXml = objTDll.FnDSToXML(dsRtn)
                strloandetail = dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanID")


                strAppRet = objdal.FnAppHBLMst(strUnqID, StrBrId, strEmp, strloandetail)

                ' P003 is appended before the result code is examined, and each branch below can
                ' append its own message as well.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")

                If strAppRet(0) = "1" Then
                    dsupd = New DataSet

                    ' strAppRet(1) is XML whose first table holds one row. Cell 0 of that row
                    ' contains the full saved screen as nested XML, and the remaining cells hold
                    ' values to stamp. dssupd keeps that outer row, while dsupd decodes the nested
                    ' screen.
                    dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                    dsupd = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")


                    dsnew = dsupd.Copy

                    ' Starts at 1 to skip the nested-XML cell. Example: if the outer row has
                    ' columns [nested, A, B], then x runs 1..2, and A and B are added as string
                    ' columns on CUS_tCusMst and set on each of its rows.
                    For x = 1 To dssupd.Tables(0).Columns.Count - 1
                        Call FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(x).ToString, dssupd.Tables(0).Rows(0).Item(x), "CUS_tCusMst")
                    Next x

                    ' The detail grid is stored as attribute-format XML in one cell. It is
                    ' converted to element format, renamed ITEMDET, stamped with the same outer
                    ' columns, and written back in attribute format. Nothing happens when the cell
                    ' is empty or the grid has no rows.
                    objds = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                    If objds <> "" Then
                        dsElem = objTDll.FnXMLToDS(objds, "")
                        If dsElem.Tables.Count > 0 Then
                            If (dsElem.Tables(0).Rows.Count > 0) Then
                                objds = objTDll.FnXMLInEltFrmt(dsElem)
                                dsElem = objTDll.FnXMLToDS(objds, "")
                                dsElem.Tables(0).TableName = "ITEMDET"
                                For x = 1 To dssupd.Tables(0).Columns.Count - 1
                                    Call FnAssignToDSApp(dsElem, dssupd.Tables(0).Columns(x).ToString, dssupd.Tables(0).Rows(0).Item(x), "ITEMDET")
                                Next x
                                dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsElem)
                            End If
                        End If
                    End If

                    ' Same round trip for the description grid. Here only an empty string is
                    ' checked before the grid is parsed.
                    objds = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                    If objds <> "" Then
                        dsDesc = objTDll.FnXMLToDS(objds, "")
                        objds = objTDll.FnXMLInEltFrmt(dsDesc)
                        dsDesc = objTDll.FnXMLToDS(objds, "")
                        dsDesc.Tables(0).TableName = "ITEMDET"
                        For x = 1 To dssupd.Tables(0).Columns.Count - 1
                            Call FnAssignToDSApp(dsDesc, dssupd.Tables(0).Columns(x).ToString, dssupd.Tables(0).Rows(0).Item(x), "ITEMDET")
                        Next x
                        dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDesc)
                    End If


                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim StrAuthBy, StrAuth As String
                    ' "N" and "Y" are the authorised-by and authorised flags passed to
                    ' FuncCUS_sUPDCusMst for approval. The reject branch passes "R" and "N" in the
                    ' same positions.
                    StrAuthBy = "N"
                    StrAuth = "Y"
                    ' strEmp is reused from here on to hold the current CusId of the first table
                    ' in dsRtn.
                    strEmp = dsRtn.Tables(0).Rows(0).Item("CusId")
                    strauto = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                    ' The constitution code is looked up to get ConstType, which picks the
                    ' customer-type letter: Individual gives I, Institution gives N, and any other
                    ' type gives T.
                    dsReturn = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")), "")
                    StrDType = dsReturn.Tables(0).Rows(0).Item("ConstType")

                    If StrDType = "Individual" Then
                        CustomerType = "I"
                    ElseIf StrDType = "Institution" Then
                        CustomerType = "N"
                    Else
                        CustomerType = "T"
                    End If
                    ' Left-pads the branch id to three characters: "5" becomes "005", "12" becomes
                    ' "012", "123" is unchanged, and an empty id becomes "00".
                    If Len(StrBrId) <= 1 Then
                        StrBrId = "00" & StrBrId
                    ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                        StrBrId = "0" & StrBrId
                    End If
                    ' The product letter comes from ShrType. ASREP or ASINST in any letter case
                    ' gives A, exactly "BS" gives B, and anything else gives N.
                    strPrdId = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")
                    If UCase(strPrdId) = "ASREP" Or UCase(strPrdId) = "ASINST" Then
                        strPrdId = "A"
                    ElseIf strPrdId = "BS" Then
                        strPrdId = "B"
                    Else
                        strPrdId = "N"
                    End If
                    ' Example: ShrType "asrep", branch "7", an Individual constitution and AutoNum
                    ' "123" give "A" + "007" + "I" + "0" + "123" = "A007I0123".
                    strNewCusId = strPrdId + StrBrId + CustomerType + StrPCB + strauto

                    ' Only when the generated id differs from the current CusId is it written to
                    ' TBLCONTROL.NewCusID and announced with message P010. The CusID caption is
                    ' passed twice, joined by "|", as the message parameters.
                    If strEmp.Trim <> strNewCusId.Trim Then
                        dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = strNewCusId.Trim

                        StrMsgParam = FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                        StrMsgParam = FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strNewCusId, "")
                    End If
                    ' When any charge ids are selected, the approver and approval time are stamped
                    ' on every CUS_tAcctCharges row before the save.
                    SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                    If SelectedItems <> "" Then
                        FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                        FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                    End If
                    ' Sends the fully rebuilt dsnew, including environment and messages, to the
                    ' customer-master update. Its status and message text come back in strLclRet.
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, StrAuthBy, StrAuth, strOPRTN, _ScrXmlCaption)
                    ' May set strLclRet(0) to "0" and replace strLclRet(1) with child-approval
                    ' errors. This is why the commit check follows it rather than coming before.
                    Call FnChkChildApproval(strUnqID, ds, strLclRet)
                    If Not strLclRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' On failure the data layer's message text becomes the whole message list. The
                    ' response is rebuilt from dsRtn, and the method returns at once after rolling
                    ' back.
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        Return strLclRet
                    End If

                    ' The pending-authorisation record for this screen key is removed only after a
                    ' successful save.
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If
                    ' Address rows are held as attribute-format XML in the first column of
                    ' TBLCONTROL. Each row is copied into a single reusable ITEMDET row and
                    ' wrapped by FnAssignAddsToDS with purpose "CUS", the current CusId and sub-id
                    ' "1". The fragments are then saved together in one call.
                    If strLclRet(0) = "-1" Then
                        dsnew1 = dsnew.Copy
                        strupdate = dsnew1.Tables("TBLCONTROL").Rows(0)(0)
                        If Not strupdate = "" Then
                            dsAddRef = objTDll.FnXMLToDS(strupdate, "")
                            strupdate = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strupdate, "")
                            dsAdd = New DataSet
                            dsAdd.Tables.Add("ITEMDET")
                            dradd = dsAdd.Tables("ITEMDET").NewRow()
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""
                            For j = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                ' Columns are added on the first row in the same order as the
                                ' source, so index k matches on later rows. The stamped columns
                                ' are appended after them and keep their first-row values for
                                ' every later row.
                                For k = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If j = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(k).ColumnName)
                                    End If
                                    dsAdd.Tables("ITEMDET").Rows.Item(0)(k) = dsAddRef.Tables(0).Rows.Item(j)(k)
                                Next
                                If j = 0 Then
                                    For y = 1 To dssupd.Tables(0).Columns.Count - 1
                                        Call FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(y).ToString, dssupd.Tables(0).Rows(0).Item(y), "ITEMDET")
                                    Next
                                End If
                                strupdate = objTDll.FnXMLInAttrFrmt(dsAdd)
                                addrestr = FnAssignAddsToDS("CUS", strEmp, "1", strupdate, strCrtdDtTime, strCrtdBy, strOPRTN)
                                stradd = stradd + addrestr
                            Next
                            ' Each fragment has its own NewDataSet root. Example:
                            ' "<NewDataSet><ITEMDET a/></NewDataSet><NewDataSet><ITEMDET
                            ' b/></NewDataSet>" becomes "<NewDataSet><ITEMDET a/><ITEMDET
                            ' b/></NewDataSet>".
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                            ' The address layer takes part in the same keyed transaction. Its
                            ' failure turns the whole approval into a rollback.
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                            If Not StrAddRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                    End If
                    If StrCommitFld = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If


                ElseIf strAppRet(0) = "2" Then
                    strMsgID = "P014"
                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                    StrCommitFld = "0"
                ElseIf strAppRet(0) = "4" Then
                    strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)

                    Call FnChkChildApproval(strUnqID, ds, strLclRet)

                    If Not strLclRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                        StrCommitFld = "0"
                    End If
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        strMsgID = "V040"
                    End If


                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"
                    StrCommitFld = "0"
                End If
                ' strMsgID is a class field and is not cleared in this method. An empty value
                ' appends nothing.
                If strMsgID = "" Then
                    strerrmsg = strerrmsg
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                End If
                ' Final outcome of the approval: commit with status "-1", or roll back with status
                ' "0".
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                    StrRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                    StrRet(0) = "0"
                End If

            ElseIf strOPRTN = "R" Then
                Dim StrUnRet() As String

                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, CType(4096, UdtTransactionLevel))
                strtxnflag = "Y"
                StrUnRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                If StrUnRet(0) = "-1" Then
                    Dim flag As String
                    Dim strAuth As String
                    flag = "R"
                    strAuth = "N"

                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, flag, strAuth, strOPRTN, "")
                    If Not strLclRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                Else
                    StrCommitFld = "0"
                    StrRet(0) = StrUnRet(0)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            End If
            ' NC/GC and MC return earlier, so this builds the result for NF, GF, A, R and
            ' unmatched tags. StrRet is a field, so for an unmatched tag its first element is
            ' whatever an earlier call left.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Catches exceptions thrown while a transaction is open. An explicit commit or
            ' rollback has already set the flag to "N".
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Asks the data layer for child-approval problems for the branch, product and account taken
    ''' from the given request DataSet. Each returned row (ERRORNO, VALUE) is turned into an ERROR
    ''' message, and the status and message text come back through the ByRef strLclRet, since no
    ''' return value is assigned. It also overwrites the shared StrBrId and strPrdId fields.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        Try
            Dim StrFinal(2) As String
            Dim dsChlds As DataSet
            Dim IntMax As Integer
            Dim i As Integer
            Dim strbusdt As String
            Dim strAcctId As String
            Dim strChildErr As String

            strbusdt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            StrFinal = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctId, strbusdt)
            ' When the caller's status is already "0", its message text becomes the base that
            ' child errors are appended to.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsChlds = New DataSet
            If StrFinal(0) = "0" Then
                dsChlds = objTDll.FnXMLToDS(StrFinal(1), "")
                IntMax = dsChlds.Tables(0).Rows.Count - 1
                ' With two error rows, two messages are appended and strLclRet ends as ("0", all
                ' messages). With no rows, strLclRet is left unchanged.
                For i = 0 To IntMax
                    strLclRet(0) = StrFinal(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChlds.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                    strChildErr = FnAssgnMsgParam(dsChlds.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChlds.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", strChildErr, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads data for the screen by operation tag. M and V fetch loan details, and N checks for an
    ''' existing loan and proposes the next loan id. U reloads a pending-authorisation record, while
    ''' G and H do nothing specific. Only a connection is opened and there is no transaction. The
    ''' Finally block closes the connection.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strLoanType As String
            Dim strAutoNum As String

            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId")
            ' EmpNo is used as the customer id for the lookups below.
            strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strLoanType = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Loantype")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strAutoNum = dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanID")


            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim dsXml As New DataSet

            ' M and V copy the fetched loan fields into TBLCONTROL of ds, the FnAssgnEvToStr
            ' parse. The response is then built from ds, not from dsRtn.
            If strOPRTN = "M" Or strOPRTN = "V" Then
                objBL.ScrXmlSchema() = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strLclRet = objdal.FnFetchHBLLoanDetl(strUnqID, strCusId, strAutoNum)
                If strLclRet(0) = "-1" Then
                    Dim dsItmTrn As New DataSet
                    Dim dsdet As New DataSet
                    Dim ds2 As New DataSet
                    Dim DrRow As DataRow
                    ds2 = objTDll.FnXMLToDS(strLclRet(1), "")
                    DrRow = ds.Tables("TBLCONTROL").Rows(0)
                    DrRow("LoanID") = ds2.Tables(0).Rows(0).Item("LoanID")
                    DrRow("LoanType") = ds2.Tables(0).Rows(0).Item("LoanType")
                    DrRow("LoanAmount") = ds2.Tables(0).Rows(0).Item("LoanAmount")
                    DrRow("BalAmount") = ds2.Tables(0).Rows(0).Item("BalAmount")
                    DrRow("TotInstall") = ds2.Tables(0).Rows(0).Item("TotInstall")
                    DrRow("CurInstall") = ds2.Tables(0).Rows(0).Item("CurInstall")
                    DrRow("InsAmount") = ds2.Tables(0).Rows(0).Item("InsAmount")
                    DrRow("RestInsAmt") = ds2.Tables(0).Rows(0).Item("RestInsAmt")
                    DrRow("StartDt") = ds2.Tables(0).Rows(0).Item("StartDt")
                    DrRow("EndDt") = ds2.Tables(0).Rows(0).Item("EndDt")
                    DrRow("TransDt") = ds2.Tables(0).Rows(0).Item("TransDt")

                    DrRow = Nothing
                End If
                ' Status "0" is reported as V017 with status "1". Every other status is returned
                ' as "-1".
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
                objBL.ScrXmlCaption() = _ScrXmlCaption
                Dim dserr1 As DataSet
                Dim ErrMsg2 As String
                Dim strMsgID As String
                strLclRet = objdal.Fnloanvalid(strUnqID, strCusId, strLoanType)

                dserr1 = New DataSet
                dserr1 = objTDll.FnXMLToDS(strLclRet(1), "")
                If dserr1.Tables(0).Rows(0).Item(0) = "Y" Then

                    StrRet(0) = "0"
                    ' This fixed message XML replaces any accumulated messages instead of being
                    ' appended to them.
                    ErrMsg2 = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Already Loan Available</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, ErrMsg2)
                    Return StrRet


                Else
                    strMsgID = "HBL"
                    ' FnGetAutoNum reads the next "HBL" value without advancing the sequence, so
                    ' the id is only a proposal at this point.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("LoanID") = FnGetAutoNum(strUnqID, "HBL", "")
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "G" Then

            ElseIf strOPRTN = "U" Then
                Dim dstmp As New DataSet
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                If strRtn(0) = "-1" Then

                    dsXml = objTDll.FnXMLToDS(strRtn(1), "")
                    ds = New DataSet
                    ds = objTDll.FnXMLToDS(dsXml.Tables(0).Rows(0).Item(0), "")
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                    Dim Drw As DataRow

                    Drw = ds.Tables("TBLCONTROL").Rows(0)
                    Drw("DEmpNo") = ds.Tables(0).Rows(0).Item("DEmpNo")
                    Drw("EmpNo") = ds.Tables(0).Rows(0).Item("EmpNo")
                    Drw("DBranchID") = ds.Tables(0).Rows(0).Item("DBranchID")
                    Drw("BranchID") = ds.Tables(0).Rows(0).Item("BranchID")
                    Drw("LoanID") = ds.Tables(0).Rows(0).Item("LoanID")

                    Drw("DLoanType") = ds.Tables(0).Rows(0).Item("DLoanType")
                    Drw("LoanType") = ds.Tables(0).Rows(0).Item("LoanType")
                    Drw("LoanAmount") = ds.Tables(0).Rows(0).Item("LoanAmount")
                    Drw("BalAmount") = ds.Tables(0).Rows(0).Item("BalAmount")
                    Drw("TotInstall") = ds.Tables(0).Rows(0).Item("TotInstall")
                    Drw("CurInstall") = ds.Tables(0).Rows(0).Item("CurInstall")
                    Drw("InsAmount") = ds.Tables(0).Rows(0).Item("InsAmount")
                    Drw("RestInsAmt") = ds.Tables(0).Rows(0).Item("RestInsAmt")
                    Drw("StartDt") = ds.Tables(0).Rows(0).Item("StartDt")
                    Drw("EndDt") = ds.Tables(0).Rows(0).Item("EndDt")
                    Drw("TransDt") = ds.Tables(0).Rows(0).Item("TransDt")


                    Drw = Nothing

                    Dim Drw1 As DataRow
                    Drw1 = ds.Tables("TBLCONTROLDEF").Rows(0)
                    Drw1("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    Drw1 = Nothing
                End If

                ' The same status mapping as M/V: a failed lookup gives V017 with status "1".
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

            ' Sets evTaskName to ChkLstBoxLoad in the environment before serialising. This is
            ' reached only for N without an existing loan, G, H and unmatched tags.
            Call objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a customer master record and its pending-authorisation records in one transaction.
    ''' When FnCusMstAppChk returns "-1", child records are checked first, and any found are
    ''' reported as validation messages followed by a rollback. The result status is "-1" when
    ''' committed and "0" when rolled back. Element 1 is the message XML from the last step that
    ''' produced one.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim blnIsTrans As Boolean
        Try

            Dim StrErrDesc As String
            Dim strretval(2) As String
            Dim StrFinRet(2) As String
            Dim strbmi As String
            strretval(0) = "-1"
            StrFinRet(0) = "-1"
            Dim dschildErrs As New DataSet
            Dim strmid As String
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            strbmi = "-1"
            StrCommitFld = "-1"

            ' BrId and CusID are read from the first table of the request, not from a named table.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strCusId = ds.Tables(0).Rows(0).Item("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
            strTblName = ds.Tables(0).TableName
            ' The screen key and menu id are written into TBLCONTROL so the data layer finds them
            ' inside the serialised strXml.
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            ' This is the only place StrDispFld is assigned. The draft calls in FnSetToDB read the
            ' value left here.
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
            Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, CType(4096, UdtTransactionLevel))

            ' Set before any data call, so the Finally block rolls back if an exception escapes
            ' before the commit decision.
            blnIsTrans = True
            strbmi = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            If strbmi = "-1" Then

                strretval = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)

                If Not strretval(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If Not strretval(0) = "-1" Then
                    dschildErrs = objTDll.FnXMLToDS(strretval(1), "")
                    ' IntVald is a class field used as the loop counter. Every child error row is
                    ' appended as a VALIDATION message.
                    For IntVald = 0 To dschildErrs.Tables(0).Rows.Count - 1
                        StrErrDesc = objTDll.FNReadResource(dschildErrs.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        strmid = FnAssgnMsgParam(dschildErrs.Tables(0).Rows(IntVald).Item("VALUE"), StrErrDesc)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dschildErrs.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strmid, "")
                        strretval(0) = "0"
                        strretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' Pending records are deleted before the master record. If that fails, the
                    ' master delete is skipped and E001 is reported with status "1".
                    strretval = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not strretval(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If strretval(0) = "-1" Then
                        strretval = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)


                        If Not strretval(0) = "-1" Then
                            StrCommitFld = "0"
                        End If

                        If strretval(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strretval(0) = "-1"
                            strretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' On a failed delete, the data layer's message text replaces the
                            ' accumulated messages.
                            strerrmsg = strretval(1)

                            strretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strretval(0) = "1"
                        strretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                strretval = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If Not strretval(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If strretval(0) = "-1" Then
                    strretval = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)


                    If Not strretval(0) = "-1" Then
                        StrCommitFld = "0"
                    End If

                    If strretval(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strretval(0) = "-1"
                        strretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = strretval(1)

                        strretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strretval(0) = "1"
                    strretval(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                blnIsTrans = False
                StrFinRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                blnIsTrans = False
                StrFinRet(0) = "0"
            End If
            ' Element 0 is derived from StrCommitFld, so a "1" from strretval is returned as "0".
            StrFinRet(1) = strretval(1)
            Return StrFinRet
        Catch
            Throw
        Finally
            If blnIsTrans Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim ColWhereValue As New Collection
            Dim ColWhereFld As New Collection
            Dim dsList As New DataSet


            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"

                    End If
                End If
                ' Only the item is supplied. The key, before and after arguments of Collection.Add
                ' are passed as Nothing.
                ColWhereFld.Add("@P_PrdID", Nothing, Nothing, Nothing)
                ColWhereValue.Add(strPrdId, Nothing, Nothing, Nothing)
            End If


            ' The lookup component is initialised before every list request.
            ObjWELNONO.FuncInitComp()

            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColWhereValue, ColWhereFld)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Reacts to a change on TXTConstCode, CBOCustomerType or TXTPrdID. It refreshes hidden values,
    ''' charge ids and the TBLOMTASK control-state table in dsRtn. The result is the shared
    ''' strLclRet array, whose element 1 is finally replaced by the whole dsRtn XML, so any message
    ''' text stored there earlier ends up inside it. Element 0 starts at "-1" and becomes "0" when
    ''' validation fails.
    ''' </summary>
    Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object
        Try
            Dim strRtn1(2) As String
            Dim strConst As String
            Dim dstmp As New DataSet
            Dim dsRtnuctp3 As DataSet
            strLclRet(0) = "-1"
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
            Dim strConstcode As Object
            strConstcode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strConstcode <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strConstcode)
                dstmp = objTDll.FnXMLToDS(strLclRet(1), "")
                ' An empty lookup result is treated as an invalid code before any row is indexed.
                If dstmp.Tables.Count = 0 OrElse dstmp.Tables(0).Rows.Count = 0 Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    dstmp = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dstmp.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConst = "I"
                    Else
                        strConst = "O"
                    End If

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dstmp.Tables(0).Rows(0).Item("ConstType")

                    ' FntaskMember rebuilds TBLOMTASK from scratch and Fntask then appends to it,
                    ' so this order matters. If the customer type is neither value, Fntask appends
                    ' to the table as it came in the request.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If
                    Call Fntask(dsRtn, , strConst)


                Else
                    Dim errstr As String


                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    errstr = FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", errstr, "")
                    strLclRet(1) = strerrmsg

                    strLclRet(0) = "0"
                End If
            End If
            ' A customer-type change always lays out the controls for constitution "I".
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    Call FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    Call FntaskMember(dsRtn, "NonMem")
                End If
                Call Fntask(dsRtn, , "I")
            End If
            ' An invalid product reports V002 with the PrdID caption. A valid one refreshes the
            ' repatriation flag, ShrType, control states and charge ids.
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then

                    dsRtnuctp3 = New DataSet
                    dsRtnuctp3 = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                    If dsRtnuctp3.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsRtnuctp3.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsRtnuctp3.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConst = "I"
                        Else
                            strConst = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If
                        Call Fntask(dsRtn, , strConst)
                    End If
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' Each charge id is appended to the existing ChargeId value, with "|" after
                    ' all but the last. Example: an empty value and rows C1, C2, C3 give
                    ' "C1|C2|C3". A previous value "X" would give "XC1|C2|C3", since the cell is
                    ' not cleared first.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")

                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then


                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)

                                DRW("ChargeId") = DRW("ChargeId") + dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")

                            Else
                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)

                                DRW("ChargeId") = DRW("ChargeId") + (dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|")

                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"

                Else
                    Dim errstr As String


                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    errstr = FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", errstr, "")
                    strLclRet(1) = strerrmsg

                    strLclRet(0) = "0"
                End If
            End If

            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per control through FnTaskGroup. The flag order is enable,
    ''' visible, read-only, row-hide, clear. Modes "U" and "H" count as read-only, and "AM" first
    ''' adds rows for TXTConstCode and TXTPrdID. Editable individual constitutions get enabled,
    ''' visible controls, and read-only ones get visible locked controls. Other constitutions get
    ''' their rows hidden. The table is changed in place, and no DataSet is returned.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try

            Dim readonly_disabled As Boolean

            readonly_disabled = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                Call FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
            End If
            ' Both branches leave through Exit Function without assigning a value, so callers must
            ' use the DataSet they passed in, not the return value.
            If Not strmode = "ReadOnly" Then

                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                Else
                    Call FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                End If
                Exit Function
            Else
                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)

                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                Else
                    Call FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)

                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, , True)

                End If
                Exit Function
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Replaces TBLOMTASK with a fresh table of seven string columns and one blank row, then
    ''' appends a row per control for the member or non-member layout. Tables.Remove throws if the
    ''' DataSet has no table of that name, so the incoming DataSet must already contain TBLOMTASK.
    ''' The blank first row remains, because FnTaskGroup is called with IsNewDataRow and adds a new
    ''' row each time.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim readonly_disabled As Boolean
            Dim dr1 As DataRow
            Dim dc1 As DataColumnCollection
            Dim Task1 As String
            readonly_disabled = False

            Call ds.Tables.Remove("TBLOMTASK")
            Call ds.Tables.Add("TBLOMTASK")
            dr1 = ds.Tables("TBLOMTASK").NewRow()
            Call ds.Tables("TBLOMTASK").Rows.Add(dr1)
            dc1 = ds.Tables("TBLOMTASK").Columns
            With dc1
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))

            End With
            Task1 = ""
            ' Any customer type other than "Mem" or "NonMem" leaves only the blank row.
            If strCusType = "Mem" Then
                Task1 = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                Task1 = "HideMemDet"
            Else
                Task1 = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If Task1 = "ShowMemDet" Then

                If strmode = "ReadOnly" Then


                    Call FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)

                    Call FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    ' The repatriation fields are shown only when WhetherRepatriate is "Yes".
                    ' Otherwise their rows are hidden through the row-hide flag.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then


                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Else

                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, , True)
                    End If
                Else
                    Call FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)

                    Call FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then


                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, , True)
                    Else

                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                    End If
                End If
            ElseIf Task1 = "HideMemDet" Then

                ' The non-member layout ignores the mode and hides the member-only controls.
                Call FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
                Call FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, , True)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call. It must be set before any entry point is
    ''' called.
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
    ''' Caption XML used for message captions and passed to the data layer. FnSetToDB reads it
    ''' through this property when building the P010 text.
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
    ''' Returns the next sequence value for Purpose, read from the "Value" column of the returned
    ''' XML. When the sequence has no current value, it is first initialised with the fixed
    ''' arguments shown, and the next value is requested with the given prefix and suffix. Otherwise
    ''' the next value is requested with strlocation.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try

            Dim strCurNo As String
            Dim strNextNo As String
            With objseq
                strCurNo = .GetCurrentValue(strUnqID, Purpose, "")
                If strCurNo = "" Then

                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1,
                                             "",
                                             "", 1, "", "", "", "", 0)
                    strNextNo = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(strNextNo, "").Tables(0).Rows(0).Item("Value")
                Else
                    strNextNo = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNextNo, "").Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow True, a new row is added after
    ''' the last one. Otherwise the last row is overwritten, and an empty table then fails on index
    ''' -1. An omitted Char flag is the NUL character and is written as an empty string, and an
    ''' omitted or empty FocusToCtlID is also written as "". Example: ("TXTPrdID", "y", "y", "n",
    ''' "n", "n") appends CTLID TXTPrdID, ENABLE y, VISIBLE y, READONLY n, ROWHIDE n, CLEARCTL n,
    ''' FOCUSTOCTRL "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String,
       Optional ByVal yRnEnable As Char = Nothing,
       Optional ByVal yRnVisible As Char = Nothing,
       Optional ByVal yRnReadOnly As Char = Nothing,
       Optional ByVal yRnRowHide As Char = Nothing,
       Optional ByVal yRnClearCtl As Char = Nothing,
       Optional ByVal FocusToCtlID As String = Nothing,
       Optional ByVal IsNewDataRow As Boolean = Nothing)
        Try

            Dim intRow As Integer
            Dim drTask As DataRow
            intRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                intRow = intRow + 1
                ' Adds a row only when the target index is past the end. With one existing row,
                ' intRow becomes 1 and a second row is added.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRow)("CTLID") = CtlID
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = ""
            If yRnReadOnly <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = ""
            If yRnRowHide <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = ""
            If yRnClearCtl <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = ""
            ' In VB, a string compared with Nothing equals "", so both Nothing and "" write an
            ' empty focus target.
            If Not FocusToCtlID = Nothing Then dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = ""
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for the purpose and branch, then records it with SetNextValue. If the
    ''' result's Changed cell is not "0", the value it returns is used instead. Returns Nothing when
    ''' the reply has no tables or no rows.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim ds, dsRes As New DataSet
            Dim strValue As String

            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strValue = ds.Tables(0).Rows(0).Item("Value")
                        dsRes = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID), "")
                        If dsRes.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strValue = dsRes.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strValue
                    End If
                Else
                    GoTo lllReturn
                End If
            End With


lllReturn:
            Return Nothing
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for the purpose and branch without recording it, so repeated calls can
    ''' return the same value. Returns Nothing when the first table has no rows. FnFetchFrmDB uses
    ''' it to propose a LoanID for purpose "HBL".
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim ds, dsRes As New DataSet
            Dim strValue As String

            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables(0).Rows.Count > 0 Then

                    strValue = ds.Tables(0).Rows(0).Item("Value")

                    Return strValue
                Else
                    GoTo lllReturn
                End If
            End With


lllReturn:
            Return Nothing
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Stamps audit and approval columns onto every ITEMDET row of the address XML according to the
    ''' operation, and returns it in attribute format. For NC, GC and A, objuna.FnChkApprv returning
    ''' "0" gives auto-approved values. NC and GC otherwise mark the rows pending. MC sets the
    ''' modifier fields. CRTDBY and CRTDDT are set for every operation. The XML must parse to a
    ''' table named ITEMDET.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsTmp As New DataSet
            Dim dr1 As DataRow
            Dim tbl As New DataTable
            Dim strOutPut(2) As String
            Dim Elements As String
            dsTmp = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then

                strOutPut = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strOutPut(0) = "0" Then
                    Call FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these "" assignments only make sure the
                    ' columns exist. Rows keep their existing values or stay null.
                    Call FnAssignToDS(dsTmp, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(dsTmp, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsTmp, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsTmp, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then

                Call FnAssignToDS(dsTmp, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsTmp, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then


                ' Approval marks rows approved even when FnChkApprv does not return "0". Only the
                ' "0" case also records "Auto" as approver.
                strOutPut = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strOutPut(0) = "0" Then
                    Call FnAssignToDS(dsTmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Call FnAssignToDS(dsTmp, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsTmp, "SENDTOEDIT", "N", "ITEMDET")
                End If
                Call FnAssignToDS(dsTmp, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsTmp, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsTmp, "SUBID", SubID, "ITEMDET")
            End If
            Call FnAssignToDS(dsTmp, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsTmp, "CRTDDT", AccessdDt, "ITEMDET")
            Elements = objTDll.FnXMLInAttrFrmt(dsTmp)
            Return Elements
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Makes sure a string column named ItmName exists, then sets it on every row unless ItmVal is
    ''' empty. TblNumber is a String, so it selects the table by name, and every call here passes
    ''' "ITEMDET". Example: a two-row table and ("APPROVE", "Y") gives both rows APPROVE = "Y",
    ''' while ("REJECT", "") only adds the column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intLp As Integer

            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intLp = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(intLp)(ItmName) = ItmVal.ToString
                Next
            Else
                For intLp = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(intLp)(ItmName) = ItmVal.ToString
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column to the first table and sets it on row 0 only. DataColumnCollection.Add
    ''' throws if a column with that name already exists, and the table needs at least one row.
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
    ''' Same effect as FnAssignToDS, but it finds the column by comparing each ColumnName exactly,
    ''' adding it only when no exact match exists. The value is then set on every row unless it is
    ''' empty. FnSetToDB uses it with named tables such as CUS_tCusMst, CUS_tAcctCharges and
    ''' ITEMDET.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")

        Dim boolcol As Boolean = False
        Try
            Dim i As Integer
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    boolcol = True
                    Exit For
                End If
            Next
            If Not boolcol Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then DSet.Tables(StrTblNum).Rows(i)(strItmName) = strItmVal.ToString
            Next
        Catch
            Throw
        Finally

        End Try
    End Function
End Class
End Namespace
