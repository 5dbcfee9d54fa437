Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDataCollection
Imports System.Math
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace OM_CustInfo

    ''' <summary>
    ''' Screen logic for bill updation and customer records. Requests and replies are XML strings.
    ''' Most methods return a two-item array: status in element 0 ("-1" on success) and reply XML in
    ''' element 1. Per-request values live in fields that each call overwrites.
    ''' </summary>
    Public Class OM_Billupdation
        ''' <summary>
        ''' Most entry points fill this dataset with a second FuncGetXMLString call on the same
        ''' request, so it is separate from ds. The replies of FnInitPage, FnSetToDB,
        ''' FnCallFrmUIEvent and the fallback of FnFetchFrmDB are serialized from it. A value meant
        ''' to reach the screen on those paths has to be written here, not into ds.
        ''' </summary>
        Private dsRtn As New DataSet
        Private dsBy As New DataSet
        ''' <summary>
        ''' FnAssgnEvToStr fills this dataset in FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB,
        ''' FnRtnListItem and FnCallFrmUIEvent. The GF draft, the child approval check, the
        ''' pay-figure replies of FnFetchFrmDB and the whole delete path read from ds, not dsRtn.
        ''' The same request can therefore be edited in one dataset and replied from the other.
        ''' </summary>
        Private ds As New DataSet
        Private DsSel As New DataSet
        ''' <summary>
        ''' Gives the connection string. FnAssgnEvToStr reads it again on every request, so a
        ''' changed configuration applies to the next call without a new instance.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private dss As New DataSet
        Private dsdraft As New DataSet
        Private dsChrgTmp As New DataSet
        ''' <summary>
        ''' In the approval path this holds a copy of the screen dataset rebuilt from the pending
        ''' record, with the pending record's columns stamped in. The customer master update
        ''' receives it, and the saved address XML is read from its TBLCONTROL.
        ''' </summary>
        Private dsnew As New DataSet
        Private DsObj As New DataSet
        ''' <summary>
        ''' dsAddRef holds the saved addresses parsed from TBLCONTROL. dsAdd holds the single
        ''' ITEMDET row that each address is copied into before it is serialized and sent on with
        ''' the approval columns.
        ''' </summary>
        Private dsAddRef As New DataSet
        Private dsAdd As New DataSet
        Private dsDesc As New DataSet
        ''' <summary>
        ''' Business layer object. FnFetchFrmDB passes it the schema and caption XML on the M and V
        ''' paths.
        ''' </summary>
        Dim objBL As New BL_CustInfo.clsBL_Billupdation
        ''' <summary>
        ''' Draft store. NF inserts a draft and GF overwrites one, both inside a transaction on the
        ''' request's connection key.
        ''' </summary>
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Data layer for the pay master, the customer master update and delete, child-record and
        ''' approval checks, constitution and product lookups, and charge IDs. Every call passes
        ''' strUnqID so the work runs on the connection objtxn opened for the request.
        ''' </summary>
        Dim objdal As New WELNONO.DAL_CustInfo.clsDAL_Billupdation
        Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Helper used for every dataset-to-XML and XML-to-dataset conversion, for switching grids
        ''' between attribute and element form, and for message text looked up by ID and language.
        ''' </summary>
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Parses request XML into the event collection and datasets, appends messages to the
        ''' message XML, and rebuilds the reply from a dataset plus those messages.
        ''' </summary>
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Keeps connections and transactions under a string key. Every call in one request passes
        ''' strUnqID, so the create, begin, commit or rollback, and close of that request all act on
        ''' the same connection.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum under the
        ''' connection key they are given.
        ''' </summary>
        Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Handles pending-approval records: approve, reject, delete, and the check
        ''' FnAssignAddsToDS uses to choose auto approval.
        ''' </summary>
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Writes the address set built during approval, inside the transaction named by strUnqID.
        ''' </summary>
        Private objadd As New DAL_Address

        ''' <summary>
        ''' strerrmsg carries the message XML that FuncAppendMessage grows during a call and that
        ''' FuncSetXMLString puts into each reply. strOPRTN holds evOprtnTag, the value FnSetToDB
        ''' and FnFetchFrmDB branch on.
        ''' </summary>
        Private strCrtdBy, StrMnuId, strerrmsg1, strerrmsg, strlang, strTblName, strOPRTN As String
        ''' <summary>
        ''' strUnqID is the connection key built in FnAssgnEvToStr. strScrMnVal is the record key
        ''' for drafts and pending approvals, which FnSetToDB and FnDeleteFrmDB each rebuild from
        ''' their own columns.
        ''' </summary>
        Private strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm, SelectedItems, mode, strconn As String
        Private strPrdId, StrDispFld, strCusId, StrMsgParam, strscreenxml, StrChrgId, strapprove As String
        ''' <summary>
        ''' StrCommitFld is "-1" while every step has passed and "0" once one fails; FnSetToDB and
        ''' FnDeleteFrmDB reset it to "-1" at the start. strtxnflag is "Y" only while a transaction
        ''' begun in FnSetToDB is open.
        ''' </summary>
        Private StrOprBrId, strPKID, strtxnflag, StrBrId, strchecksum, StrCommitFld As String
        Private stradd, strCrtdDtTime, strScrID As String
        ''' <summary>
        ''' Event collection of the current request. FnRtnEntColValue reads names from it,
        ''' FnChngEntColValues writes evTaskName into it, and every reply is built with it.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ParentMnuId, _ScrXmlSchema, _ParentXML As String
        Private strScrChangXML, _ScrXmlCaption, _ParentScrId As String
        Private tranmode1, tranmode2 As Boolean
        ''' <summary>
        ''' Each array has three elements, indexes 0 to 2, and callers use 0 for status and 1 for
        ''' reply XML. FnSetToDB returns StrRet itself on most paths, and FnCallFrmUIEvent returns
        ''' whatever array strLclRet holds. An array a caller keeps is therefore the one the next
        ''' call on this instance writes into.
        ''' </summary>
        Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
        Private StrSelChkLstItems() As String
        Private DRW, dradd As DataRow
        ''' <summary>
        ''' Loop counters kept as fields: inti walks the charge rows in FnCallFrmUIEvent, and
        ''' IntVald walks the child-record rows in FnDeleteFrmDB.
        ''' </summary>
        Dim inti, IntVald As Integer
        ''' <summary>
        ''' dssupd keeps the pending record that FnApprove returns. The address loop can then stamp
        ''' its columns after the master update has run.
        ''' </summary>
        Private dssnew, dssupd, dsreturn As New DataSet

        ''' <summary>
        ''' Opens a connection for the request key and closes it at once. Always returns status "-1"
        ''' with the request echoed back.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim DsTmp As New DataSet
                Dim strInitRet(2) As String

                ' The dataset is named DETAIL before FnAssgnEvToStr fills it. The reply is built
                ' from dsRtn, so DsTmp only feeds the event fields.
                DsTmp.DataSetName = "DETAIL"
                Call FnAssgnEvToStr(strXml, ColnEntVar, DsTmp)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' The connection is opened and closed right away, with nothing run on it.
                ' FnAssgnEvToStr must come first, because it sets both strUnqID and strconn.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                Call objtxn.FuncCloseConnection(strUnqID)

                ' No path here sets a failure status. An exception from parsing or from the
                ' connection is rethrown to the caller instead.
                strInitRet(0) = "-1"
                strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strInitRet

            Catch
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
        ''' Fills ColnEntVar and DS from the request and caches the event values in fields. Every
        ''' public entry point calls it first, so these fields always hold the latest request.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                ' The event collection is parsed first, because every FnRtnEntColValue read below
                ' looks up names in ColnEntVar.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                ' strconn is refreshed on every request, ready for the FuncCreateConnection call
                ' each entry point makes after this method.
                strconn = objBbkConfig.GetCnStr

                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                ' evDateTime is part of the connection key below. It is also the created or
                ' approved time stamped on drafts, charges and addresses.
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' evOprtnTag selects the branch in FnSetToDB and FnFetchFrmDB, and it is passed on
                ' to FnDelCusMst, FuncCUS_sUPDCusMst and FnAssignAddsToDS.
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

                ' Connection key for objtxn, made of user, menu and time with spaces removed. For
                ' example, "U1", "M5" and "10 30" give "U1M51030". Every objtxn call in one
                ' request must use this same key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Dispatches on evOprtnTag: NC and GC insert the pay master, MC updates it, NF and GF save
        ''' drafts, A approves and R rejects. Other tags fall through to the reply built at the end.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

            Dim intCt, j, k, intAddCt As Integer
            Dim STrID, strADDID, StrEmpCode, strCusNo, StrtrCusType, StrCustTypeHdn, StrMsgAutoNum, StrmemNo, StrCusIDMaxLen As String
            Dim strJointAcct, strJointapp, strLogval As String
            Dim strThsyr, strThsmn As String
            Dim strRejRet() As String
            Dim ObjTmp As Object

            Try
                ' This local dss hides the field of the same name inside this method, so the
                ' constitution lookup in the approval path leaves the field untouched.
                Dim DsTmp1, dsp, dsCopy, dss As New DataSet

                ' Fixed "0" segment of the customer number built during approval.
                StrCusIDMaxLen = "0"
                ' Steps that fail set StrCommitFld to "0". The commit or rollback at the end of
                ' each branch follows it.
                StrCommitFld = "-1"

                ' The request is parsed twice: FnAssgnEvToStr fills ds and the event fields, then
                ' FuncGetXMLString fills dsRtn. NC, GC, MC and NF serialize dsRtn, GF serializes
                ' ds, and every reply here is built from dsRtn.
                Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' These reads throw when TBLCONTROL or TBLCONTROLDEF is missing or has no first
                ' row. That happens before the connection below is opened.
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
                StrEmpCode = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Branch and employee joined by "|" form the record key for drafts and pending
                ' approvals, for example "12|E7".
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
                ' The first table's name is later used as the table for the CusID caption in
                ' message P010.
                strTblName = dsRtn.Tables(0).TableName

                ' Year and month, together with branch and employee, are the keys NC, GC and MC
                ' pass to the pay master insert or update.
                strThsyr = dsRtn.Tables("TBLCONTROL").Rows(0)("Year")
                strThsmn = dsRtn.Tables("TBLCONTROL").Rows(0)("month")
                ' Opened for every tag. The Finally block closes it on every exit, including the
                ' early returns.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' NC, GC and MC write the pay master without calling FuncBeginTransaction here and
                ' return early. Their status is "-1" on success and "0" otherwise.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    Dim strOutXML As String
                    strOutXML = objTDll.FnDSToXML(dsRtn)
                    ' The whole request goes to the data layer as XML, next to the key fields read
                    ' above.
                    strLclRet = objdal.FnInsPayMst(strUnqID, StrBrId, StrEmpCode, strThsyr, strThsmn, strOutXML)
                    ' Status "-1" from FnInsPayMst gives commit and message P020. On failure the
                    ' message ID is still P020, but its text comes from resource P006.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "MC" Then
                    Dim strOutXML As String
                    strOutXML = objTDll.FnDSToXML(dsRtn)
                    ' MC sends the same XML and keys to FnUpdatePayMst. Success reports P001;
                    ' failure reports ID P020 with the P006 text, as in NC.
                    strLclRet = objdal.FnUpdatePayMst(strUnqID, StrBrId, StrEmpCode, strThsyr, strThsmn, strOutXML)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ElseIf strOPRTN = "NF" Then

                    ' NF stores the whole request as a new draft keyed by menu and strScrMnVal. GF
                    ' below overwrites the draft found by HDU_PK_ID.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' From here until the explicit commit or rollback, strtxnflag "Y" lets the
                    ' Finally block roll back if an exception escapes.
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(dsRtn)
                    ' The draft is keyed by menu and strScrMnVal, for example "12|E7", and stores
                    ' StrDispFld as its display value. In this class only FnDeleteFrmDB sets
                    ' StrDispFld, so here it holds whatever an earlier call on this instance left,
                    ' or Nothing.
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' NF reports P005 on success and E001 on failure. The status follows
                    ' StrCommitFld in the same way.
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                        StrRet(0) = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If

                ElseIf strOPRTN = "GF" Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' GF serializes ds, the dataset filled by FnAssgnEvToStr, while NF serializes
                    ' dsRtn.
                    strscreenxml = objTDll.FnDSToXML(ds)

                    ' The draft to overwrite is found by strPKID, the HDU_PK_ID of TBLCONTROLDEF,
                    ' not by menu and record key.
                    strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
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
                    ' HDU_PK_ID is read again from the same cell as at the start of the method, so
                    ' strPKID keeps its value.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' FnApprove's status picks the branch. "1" applies the pending record, "2"
                    ' reports P014 and commits, "3" and "5" report P007 or P008 and roll back, and
                    ' "4" runs only the child checks. Any other code sets no message ID here, so
                    ' strMsgID keeps the value of an earlier call on this instance.
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strAppRet(0) = "1" Then
                        Dim Ds_val As New DataSet

                        ' FnApprove returns the pending record. Column 0 of its first row holds
                        ' the saved screen XML. Columns 1 onward are values that get stamped into
                        ' the customer, grid and address tables below.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                        ' The saved screen XML becomes Ds_val, the screen dataset stored with the
                        ' pending record.
                        Ds_val = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")

                        ' Copy gives dsnew its own tables, so the stamping below leaves Ds_val
                        ' unchanged.
                        dsnew = Ds_val.Copy

                        ' k starts at 1 because column 0 is the screen XML itself. Each other
                        ' pending column becomes a string column on CUS_tCusMst with its value in
                        ' every row; an empty value only adds the column.
                        For k = 1 To dssupd.Tables(0).Columns.Count - 1
                            Call FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0)(k), "CUS_tCusMst")
                        Next

                        ObjTmp = dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                        If ObjTmp <> "" Then

                            ' A grid with no table or no rows is left as stored, without the
                            ' pending record's columns.
                            DsTmp1 = objTDll.FnXMLToDS(ObjTmp, "")
                            If DsTmp1.Tables.Count > 0 Then
                                If DsTmp1.Tables(0).Rows.Count > 0 Then

                                    ' The grid is stored in attribute form. It is turned into
                                    ' element form and renamed ITEMDET so FnAssignToDSApp can
                                    ' address it by name, then written back in attribute form.
                                    ObjTmp = objTDll.FnXMLInEltFrmt(DsTmp1)
                                    DsTmp1 = objTDll.FnXMLToDS(ObjTmp, "")
                                    DsTmp1.Tables(0).TableName = "ITEMDET"
                                    For k = 1 To dssupd.Tables(0).Columns.Count - 1
                                        Call FnAssignToDSApp(DsTmp1, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0)(k), "ITEMDET")
                                    Next

                                    ' The grid goes back into the same cell in attribute form, now
                                    ' with the pending record's columns on every row.
                                    dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsTmp1)
                                End If
                            End If

                        End If


                        ' Description_GrdXml of CUS_tMemTypes gets the same element-form round
                        ' trip and stamping as Detail_GrdXml above.
                        ObjTmp = dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")

                        If ObjTmp <> "" Then
                            ' This path indexes Tables(0) without a count check, so a non-empty
                            ' Description_GrdXml must yield at least one table.
                            dsp = objTDll.FnXMLToDS(ObjTmp, "")
                            ObjTmp = objTDll.FnXMLInEltFrmt(dsp)
                            dsp = objTDll.FnXMLToDS(ObjTmp, "")
                            dsp.Tables(0).TableName = "ITEMDET"

                            For k = 1 To dssupd.Tables(0).Columns.Count - 1
                                Call FnAssignToDSApp(dsp, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0)(k), "ITEMDET")
                            Next

                            dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsp)
                        End If

                        ' The data layer object receives the schema here, before
                        ' FuncCUS_sUPDCusMst is called in this path.
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        ' These two flags go to FuncCUS_sUPDCusMst in the approval path. The
                        ' reject path passes "R" and "N" in the same positions.
                        strJointapp = "N"
                        strJointAcct = "Y"
                        ' CusId from the first table of the posted request is the customer number
                        ' compared below. It is also the key under which the saved addresses are
                        ' written.
                        strCusNo = dsRtn.Tables(0).Rows(0)("CusId")
                        ' AutoNum is used as posted. Nothing in this method draws a new number, so
                        ' the computed customer number depends on what the screen sent.
                        StrMsgAutoNum = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                        ' The constitution lookup uses ConstCode as posted in CUS_tCusMst, and the
                        ' first row's ConstType decides the type letter. An empty reply throws on
                        ' Rows(0).
                        dss = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")), "")
                        StrCustTypeHdn = dss.Tables(0).Rows(0)("ConstType")
                        If StrCustTypeHdn = "Individual" Then
                            StrtrCusType = "I"
                        ElseIf StrCustTypeHdn = "Institution" Then
                            StrtrCusType = "N"
                        Else
                            StrtrCusType = "T"
                        End If
                        ' Pads the branch to three digits: "7" becomes "007" and "12" becomes
                        ' "012". An empty branch becomes "00", and three or more digits stay as
                        ' they are.
                        If Len(StrBrId) <= 1 Then
                            StrBrId = "00" + StrBrId
                        ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                            StrBrId = "0" + StrBrId
                        End If
                        ' ShrType comes from the saved screen in dsnew, not from the posted
                        ' request. FnCallFrmUIEvent fills it from the product's short description
                        ' when the product is entered.
                        StrmemNo = dsnew.Tables("TBLCONTROL").Rows(0)("ShrType")
                        ' ASREP and ASINST match in any case, but "BS" matches only in upper case.
                        ' Anything else, including an empty ShrType, gives "N".
                        If UCase(StrmemNo) = "ASREP" Or UCase(StrmemNo) = "ASINST" Then
                            StrmemNo = "A"
                        ElseIf StrmemNo = "BS" Then
                            StrmemNo = "B"
                        Else
                            StrmemNo = "N"
                        End If
                        ' Customer number is the membership letter, the three-digit branch, the
                        ' customer type letter, "0", then the auto number. Example: ShrType "BS",
                        ' branch "7", constitution "Individual" and AutoNum "123" give "B" & "007"
                        ' & "I" & "0" & "123" = "B007I0123".
                        strLogval = StrmemNo + StrBrId + StrtrCusType + StrCusIDMaxLen + StrMsgAutoNum
                        ' A mismatch is reported, not rejected. The computed number goes into
                        ' NewCusID and message P010 carries it, while the posted CusId is still
                        ' the key used for the addresses below.
                        If strCusNo.Trim <> strLogval.Trim Then
                            dsnew.Tables("TBLCONTROL").Rows(0)("NewCusID") = strLogval.Trim
                            ' The caption of CusID is read from the ScrXmlCaption property for the
                            ' first table's name. It is used twice, joined by "|", as the message
                            ' parameters.
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strLogval)
                        End If

                        ' ChargeID is read from row 0 of CUS_tAcctCharges in dsnew. An empty value
                        ' skips the stamping.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        If SelectedItems <> "" Then
                            ' Approval date and user are stamped on the charges only when a charge
                            ' list exists.
                            Call FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            Call FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If

                        ' The update receives dsnew serialized with the current event collection
                        ' and messages, together with AllowOverride, the two flags, the operation
                        ' tag and the caption XML.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strJointapp, strJointAcct, strOPRTN, _ScrXmlCaption)
                        ' The child check runs on ds, the request as posted, not on dsnew. It can
                        ' turn a successful update result into "0" and replace its message.
                        Call FnChkChildApproval(strUnqID, ds, strLclRet)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' On failure this returns at once. strtxnflag is cleared first, so the
                        ' Finally block only closes the connection and does not roll back a second
                        ' time.
                        If StrCommitFld = "0" Then
                            ' On failure the message XML returned by the data layer replaces the
                            ' messages gathered so far in this call.
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        End If
                        ' The pending record is removed only after the master update passed,
                        ' inside the same transaction, so a later failure rolls both back.
                        If strLclRet(0) = "-1" Then
                            ' The delete uses the same menu, strScrMnVal and operator branch that
                            ' FnApprove was given.
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        If strLclRet(0) = "-1" Then
                            ' The address loop works on a copy, so TBLCONTROL in dsnew is not
                            ' changed by reading the address XML out of it.
                            dsCopy = dsnew.Copy
                            STrID = dsCopy.Tables("TBLCONTROL").Rows(0)(0)

                            ' Column 0 of TBLCONTROL holds the address XML; an empty value means
                            ' there are no addresses to save.
                            If (STrID <> "") Then
                                ' The stored address XML is turned into element form and parsed
                                ' again, so its rows and columns can be read by index below.
                                dsAddRef = objTDll.FnXMLToDS(STrID, "")
                                STrID = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(STrID, "")
                                ' A fresh dataset per approval holds the one ITEMDET row reused
                                ' for every address. It starts with no columns; the first pass
                                ' creates them.
                                dsAdd = New DataSet
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                ' ITEMDET in dsAdd holds one reused row. Its columns are created
                                ' from the first address row only, and each address row is copied
                                ' over row 0 before it is serialized. Audit columns from the
                                ' approval record are added on the first pass only; later passes
                                ' overwrite only the address columns, so the audit values stay.
                                For intCt = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intCt = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(intCt)(j)
                                    Next
                                    If intCt = 0 Then
                                        For intAddCt = 1 To dssupd.Tables(0).Columns.Count - 1
                                            ' FnAssignToDS adds each pending column to the single
                                            ' row. Because the column is new, a non-empty value is
                                            ' written; an empty pending value leaves that cell
                                            ' DBNull.
                                            Call FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(intAddCt).ToString, dssupd.Tables(0).Rows(0)(intAddCt), "ITEMDET")
                                        Next
                                    End If

                                    ' The row is serialized in attribute form. FnAssignAddsToDS
                                    ' parses it again and adds the approval and audit columns,
                                    ' once per address.
                                    STrID = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    ' Purpose "CUS", key strCusNo, sub ID "1" and the operation
                                    ' tag, which is "A" here, go to FnAssignAddsToDS. That method
                                    ' runs its A branch, so every address row comes back marked
                                    ' approved.
                                    strADDID = FnAssignAddsToDS("CUS", strCusNo, "1", STrID, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd += strADDID
                                Next

                                ' Each fragment comes back wrapped in its own NewDataSet element.
                                ' The wrappers are stripped and one is put around the whole set.
                                ' Example: two fragments "<NewDataSet><A/></NewDataSet>" become
                                ' "<NewDataSet><A/><A/></NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                ' FuncSetToDB writes the whole address set in this transaction
                                ' with "Y" and "A". A failing status sets StrCommitFld to "0", so
                                ' the master update and pending delete roll back with it.
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If

                        ' P003 follows a full approval. E001 follows any failure after the master
                        ' update, such as the pending delete or the address write.
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                    ElseIf strAppRet(0) = "2" Then
                        ' Code "2" leaves StrCommitFld at "-1", so P014 is reported and the
                        ' transaction commits with no further writes here.
                        strMsgID = "P014"
                    ElseIf strAppRet(0) = "3" Then
                        ' Codes "3" and "5" both roll back. Only the message differs.
                        strMsgID = "P007"
                        StrCommitFld = "0"
                    ElseIf strAppRet(0) = "4" Then
                        ' Code "4" checks child approval on dsRtn without updating the master.
                        ' When the check passes, the pending record is deleted and V040 is
                        ' reported.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        ' The data layer check and this class's child check write to the same
                        ' strLclRet. The second can only turn its status into "0", adding its
                        ' error rows to the message.
                        Call FnChkChildApproval(strUnqID, ds, strLclRet)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            ' The caller receives strLclRet, whose element 0 holds the failing
                            ' status from the checks and element 1 the reply built just above.
                            StrRet(0) = "0"
                            StrCommitFld = "0"
                            Return strLclRet
                        End If
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            ' V040 is chosen even when FnDeleteUnAuth fails. In that case
                            ' StrCommitFld is "0", so the work rolls back while the message stays
                            ' V040.
                            strMsgID = "V040"
                        End If
                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If
                    ' An empty message ID appends nothing.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"))
                    End If
                    ' For every approval code, commit or rollback follows StrCommitFld, and the
                    ' returned status follows it too.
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
                    ' Reject opens its own transaction, as NF, GF and A do, and strtxnflag guards
                    ' it for the Finally block.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' FnReject returns "-1" on success. The master is then updated with flags "R"
                    ' and "N" and no caption. A failed reject passes its own code back in
                    ' StrRet(0).
                    strRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If strRejRet(0) = "-1" Then
                        Dim h1, h2 As String
                        h1 = "R"
                        h2 = "N"

                        ' The rejection update sends the posted request from dsRtn, not a rebuilt
                        ' pending screen, with an empty caption.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, h1, h2, strOPRTN, "")
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            ' P004 reports a completed rejection, and E001 a failed master update
                            ' after a successful reject.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                            StrRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                            StrRet(0) = "0"
                        End If
                    Else
                        StrCommitFld = "0"
                        StrRet(0) = strRejRet(0)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    End If
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                End If
                ' Shared reply for NF, GF, A, R and any tag that matched none of the branches. For
                ' an unmatched tag, StrRet(0) is not set in this call and keeps an earlier value.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                ' strtxnflag is "Y" only between the begin and the explicit commit or rollback, so
                ' this rollback fires only when an exception left the transaction open.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Closed on every exit, including the early returns of NC, GC and MC and the
                ' approval failures.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Reports through strLclRet, not through the return value. When the child approval check
        ''' returns "0", strLclRet(0) becomes "0" and strLclRet(1) lists every error row. If
        ''' strLclRet(0) was already "0" on entry, its message is kept and the new errors are
        ''' appended after it.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Dim ErrDs As DataSet
            Dim intRowCount As Integer
            Dim StrParamValue, StrAcctID As String
            Dim strAmtDetls() As String
            Dim strEffDateApp As String
            Try
                strAmtDetls = New String(2) {}
                ' The business date from the events is the effective date the child check runs
                ' for.
                strEffDateApp = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' These writes replace the shared StrBrId and strPrdId with values from the passed
                ' dataset. FnSetToDB reads neither field after it calls this method.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                StrAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

                ' The data layer returns a status in element 0 and, for status "0", error rows as
                ' XML in element 1, checked by branch, product, account and date.
                strAmtDetls = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrAcctID, strEffDateApp)

                ' When the caller has already failed, its message is the base the new errors are
                ' added to. Otherwise the shared strerrmsg is the base.
                If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)
                ErrDs = New DataSet
                ' Any status other than "0" leaves strLclRet exactly as it came in.
                If strAmtDetls(0) = "0" Then

                    ErrDs = objTDll.FnXMLToDS(strAmtDetls(1))
                    ' Example: two error rows give two appended ERROR messages, and strLclRet(1)
                    ' ends holding both. With zero rows, strLclRet stays unchanged even though the
                    ' status was "0".
                    For intRowCount = 0 To ErrDs.Tables(0).Rows.Count - 1
                        strLclRet(0) = strAmtDetls(0)
                        ' Each error row's ERRORNO selects the message text, and its VALUE fills
                        ' the message parameter.
                        strerrmsg1 = objTDll.FNReadResource(ErrDs.Tables(0).Rows(intRowCount)!ERRORNO, strlang, "MSG")
                        StrParamValue = clsXMLMessage.FnAssgnMsgParam(ErrDs.Tables(0).Rows(intRowCount)!VALUE, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, ErrDs.Tables(0).Rows(intRowCount)!ERRORNO, "ERROR", StrParamValue)
                        strLclRet(1) = strerrmsg
                    Next
                End If


            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Returns the pay figures of one employee for one year and month. M first runs
        ''' FnValidUpDate for branch, year and month; V fetches at once; any other tag gets the
        ''' request back with the task name for loading lists. The fetched figures go into
        ''' TBLCONTROL of ds, and those replies are built from ds.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
                ' EmpNo is kept in strCusId and passed to FnFetchPayDetl as the employee key.
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
                Dim strYR, StrMNTH As String
                ' DataTable looks up a column name without regard to case when only one column
                ' matches, so "year" here reads the same column that FnSetToDB reads as "Year".
                strYR = dsRtn.Tables("TBLCONTROL").Rows(0)("year")
                StrMNTH = dsRtn.Tables("TBLCONTROL").Rows(0)("month")

                ' Closed in Finally on every return, including the early ones below.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strOPRTN = "M" Then

                    ' The business layer object receives the schema and caption on each M and V
                    ' call.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' A status other than "-1" from FnValidUpDate skips the fetch and reaches the
                    ' fallback reply at the end of the method.
                    strLclRet = objdal.FnValidUpDate(strUnqID, StrBrId, strYR, StrMNTH)
                    If strLclRet(0) = "-1" Then
                        Dim dsTmpFas As DataSet
                        Dim strPayMsg As String

                        dsTmpFas = New DataSet

                        dsTmpFas = objTDll.FnXMLToDS(strLclRet(1))

                        ' "Y" in the first cell of the validity check stops the update with a
                        ' fixed message and status "0".
                        If dsTmpFas.Tables(0).Rows(0)(0) = "Y" Then
                            StrRet(0) = "0"
                            ' This stop message is fixed English text with ID P020 instead of a
                            ' resource lookup, so it does not follow strlang.
                            strPayMsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Can Not Update After FASPosting</MSGVALUE></Process></ERRMSG>"
                            objtxn.FuncCommitTransaction(strUnqID)

                            ' The reply is built from dsRtn with only this message, so no pay
                            ' figures are returned in this case.
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strPayMsg)
                            Return StrRet


                        End If

                        ' Pay figures are copied into row 0 of TBLCONTROL in ds, and the reply
                        ' below is built from ds, not dsRtn.
                        strLclRet = objdal.FnFetchPayDetl(strUnqID, StrBrId, strCusId, strYR, StrMNTH)
                        If strLclRet(0) = "-1" Then
                            Dim dsHOTmp, dsBRTmp, dsHO As DataSet
                            Dim Rows As DataRow
                            dsBRTmp = New DataSet
                            dsHOTmp = New DataSet
                            dsHO = New DataSet

                            dsHO = objTDll.FnXMLToDS(strLclRet(1))

                            ' Rows is row 0 of TBLCONTROL in ds. Each target column must already
                            ' exist there and each source column must exist in the fetched row, or
                            ' the assignment throws.
                            Rows = ds.Tables("TBLCONTROL").Rows(0)
                            Rows("Basic") = dsHO.Tables(0).Rows(0)("Basic")
                            Rows("TotEar") = dsHO.Tables(0).Rows(0)("TotEar")
                            Rows("SpPay") = dsHO.Tables(0).Rows(0)("SpPay")
                            Rows("HRA") = dsHO.Tables(0).Rows(0)("HRA")
                            Rows("da") = dsHO.Tables(0).Rows(0)("da")
                            Rows("SplAllow") = dsHO.Tables(0).Rows(0)("SplAllow")
                            Rows("CCA") = dsHO.Tables(0).Rows(0)("CCA")
                            Rows("ConveyAllow") = dsHO.Tables(0).Rows(0)("ConveyAllow")
                            Rows("CashAllow") = dsHO.Tables(0).Rows(0)("CashAllow")
                            Rows("WashAllow") = dsHO.Tables(0).Rows(0)("WashAllow")
                            Rows("DeputAllow") = dsHO.Tables(0).Rows(0)("DeputAllow")
                            Rows("HillAllow") = dsHO.Tables(0).Rows(0)("HillAllow")
                            Rows("GradPay") = dsHO.Tables(0).Rows(0)("GradPay")
                            Rows("TotDedu") = dsHO.Tables(0).Rows(0)("TotDedu")
                            Rows("NetPay") = dsHO.Tables(0).Rows(0)("NetPay")
                            Rows("FestAdv") = dsHO.Tables(0).Rows(0)("FestAdv")
                            Rows("LIC") = dsHO.Tables(0).Rows(0)("LIC")
                            Rows("GrpIns") = dsHO.Tables(0).Rows(0)("GrpIns")
                            Rows("RecDep") = dsHO.Tables(0).Rows(0)("RecDep")
                            Rows("Pf") = dsHO.Tables(0).Rows(0)("Pf")
                            Rows("VolPF") = dsHO.Tables(0).Rows(0)("VolPF")
                            Rows("SSLPrin") = dsHO.Tables(0).Rows(0)("SSLPrin")
                            Rows("SSLInt") = dsHO.Tables(0).Rows(0)("SSLInt")
                            Rows("SSLPrin2") = dsHO.Tables(0).Rows(0)("SSLPrin2")
                            Rows("SSLInt2") = dsHO.Tables(0).Rows(0)("SSLInt2")
                            Rows("HBA1") = dsHO.Tables(0).Rows(0)("HBA1")
                            Rows("HBA2") = dsHO.Tables(0).Rows(0)("HBA2")
                            Rows("HBA3") = dsHO.Tables(0).Rows(0)("HBA3")
                            Rows("HBA4") = dsHO.Tables(0).Rows(0)("HBA4")
                            Rows("RHFL") = dsHO.Tables(0).Rows(0)("RHFL")
                            ' Screen field HBAInt is filled from column HBAAccu, and the two
                            ' remark fields from HO_Remarks and BR_Remarks. The other names match
                            ' one to one.
                            Rows("HBAInt") = dsHO.Tables(0).Rows(0)("HBAAccu")
                            Rows("VechAdv") = dsHO.Tables(0).Rows(0)("VechAdv")
                            Rows("ScrInt") = dsHO.Tables(0).Rows(0)("ScrInt")
                            Rows("Quarters") = dsHO.Tables(0).Rows(0)("Quarters")
                            Rows("IncTax") = dsHO.Tables(0).Rows(0)("IncTax")
                            Rows("OtherRec") = dsHO.Tables(0).Rows(0)("OtherRec")
                            Rows("OtherRec2") = dsHO.Tables(0).Rows(0)("OtherRec2")
                            Rows("OtherRec3") = dsHO.Tables(0).Rows(0)("OtherRec3")
                            Rows("OtherRec4") = dsHO.Tables(0).Rows(0)("OtherRec4")
                            Rows("GLother1") = dsHO.Tables(0).Rows(0)("GLother1")
                            Rows("GLother2") = dsHO.Tables(0).Rows(0)("GLother2")
                            Rows("GLother3") = dsHO.Tables(0).Rows(0)("GLother3")
                            Rows("GLother4") = dsHO.Tables(0).Rows(0)("GLother4")
                            Rows("CompLoan") = dsHO.Tables(0).Rows(0)("CompLoan")
                            Rows("AdhocInt") = dsHO.Tables(0).Rows(0)("AdhocInt")
                            Rows("NewsAllow") = dsHO.Tables(0).Rows(0)("NewsAllow")
                            Rows("ProfTAX") = dsHO.Tables(0).Rows(0)("ProfTAX")
                            Rows("CompLoanInt") = dsHO.Tables(0).Rows(0)("CompLoanInt")
                            Rows("CarAdv") = dsHO.Tables(0).Rows(0)("CarAdv")
                            Rows("CarInt") = dsHO.Tables(0).Rows(0)("CarInt")
                            Rows("HORmrk") = dsHO.Tables(0).Rows(0)("HO_Remarks")
                            Rows("BRRmrk") = dsHO.Tables(0).Rows(0)("BR_Remarks")
                        End If
                        ' Fetch status "0" goes back to the caller as "1" with message V017. Any
                        ' other status goes back as "-1".
                        If strLclRet(0) = "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return strLclRet
                        Else
                            strLclRet(0) = "-1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return strLclRet
                        End If
                    End If
                ElseIf strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    strLclRet = objdal.FnFetchPayDetl(strUnqID, StrBrId, strCusId, strYR, StrMNTH)
                    If strLclRet(0) = "-1" Then
                        Dim dsHOTmp, dsBRTmp, dsHO As DataSet
                        Dim Rows As DataRow
                        dsBRTmp = New DataSet
                        dsHOTmp = New DataSet
                        dsHO = New DataSet

                        dsHO = objTDll.FnXMLToDS(strLclRet(1))

                        ' This copy is the same list as in the M path. A column added or renamed
                        ' in one list has to be changed in the other as well.
                        Rows = ds.Tables("TBLCONTROL").Rows(0)
                        Rows("Basic") = dsHO.Tables(0).Rows(0)("Basic")
                        Rows("TotEar") = dsHO.Tables(0).Rows(0)("TotEar")
                        Rows("SpPay") = dsHO.Tables(0).Rows(0)("SpPay")
                        Rows("HRA") = dsHO.Tables(0).Rows(0)("HRA")
                        Rows("da") = dsHO.Tables(0).Rows(0)("da")
                        Rows("SplAllow") = dsHO.Tables(0).Rows(0)("SplAllow")
                        Rows("CCA") = dsHO.Tables(0).Rows(0)("CCA")
                        Rows("ConveyAllow") = dsHO.Tables(0).Rows(0)("ConveyAllow")
                        Rows("CashAllow") = dsHO.Tables(0).Rows(0)("CashAllow")
                        Rows("WashAllow") = dsHO.Tables(0).Rows(0)("WashAllow")
                        Rows("DeputAllow") = dsHO.Tables(0).Rows(0)("DeputAllow")
                        Rows("HillAllow") = dsHO.Tables(0).Rows(0)("HillAllow")
                        Rows("GradPay") = dsHO.Tables(0).Rows(0)("GradPay")
                        Rows("TotDedu") = dsHO.Tables(0).Rows(0)("TotDedu")
                        Rows("NetPay") = dsHO.Tables(0).Rows(0)("NetPay")
                        Rows("FestAdv") = dsHO.Tables(0).Rows(0)("FestAdv")
                        Rows("LIC") = dsHO.Tables(0).Rows(0)("LIC")
                        Rows("GrpIns") = dsHO.Tables(0).Rows(0)("GrpIns")
                        Rows("RecDep") = dsHO.Tables(0).Rows(0)("RecDep")
                        Rows("Pf") = dsHO.Tables(0).Rows(0)("Pf")
                        Rows("VolPF") = dsHO.Tables(0).Rows(0)("VolPF")
                        Rows("SSLPrin") = dsHO.Tables(0).Rows(0)("SSLPrin")
                        Rows("SSLInt") = dsHO.Tables(0).Rows(0)("SSLInt")
                        Rows("SSLPrin2") = dsHO.Tables(0).Rows(0)("SSLPrin2")
                        Rows("SSLInt2") = dsHO.Tables(0).Rows(0)("SSLInt2")
                        Rows("HBA1") = dsHO.Tables(0).Rows(0)("HBA1")
                        Rows("HBA2") = dsHO.Tables(0).Rows(0)("HBA2")
                        Rows("HBA3") = dsHO.Tables(0).Rows(0)("HBA3")
                        Rows("HBA4") = dsHO.Tables(0).Rows(0)("HBA4")
                        Rows("RHFL") = dsHO.Tables(0).Rows(0)("RHFL")
                        Rows("HBAInt") = dsHO.Tables(0).Rows(0)("HBAAccu")
                        Rows("VechAdv") = dsHO.Tables(0).Rows(0)("VechAdv")
                        Rows("ScrInt") = dsHO.Tables(0).Rows(0)("ScrInt")
                        Rows("Quarters") = dsHO.Tables(0).Rows(0)("Quarters")
                        Rows("IncTax") = dsHO.Tables(0).Rows(0)("IncTax")
                        Rows("OtherRec") = dsHO.Tables(0).Rows(0)("OtherRec")
                        Rows("OtherRec2") = dsHO.Tables(0).Rows(0)("OtherRec2")
                        Rows("OtherRec3") = dsHO.Tables(0).Rows(0)("OtherRec3")
                        Rows("OtherRec4") = dsHO.Tables(0).Rows(0)("OtherRec4")
                        Rows("GLother1") = dsHO.Tables(0).Rows(0)("GLother1")
                        Rows("GLother2") = dsHO.Tables(0).Rows(0)("GLother2")
                        Rows("GLother3") = dsHO.Tables(0).Rows(0)("GLother3")
                        Rows("GLother4") = dsHO.Tables(0).Rows(0)("GLother4")
                        Rows("CompLoan") = dsHO.Tables(0).Rows(0)("CompLoan")
                        Rows("AdhocInt") = dsHO.Tables(0).Rows(0)("AdhocInt")
                        Rows("NewsAllow") = dsHO.Tables(0).Rows(0)("NewsAllow")
                        Rows("ProfTAX") = dsHO.Tables(0).Rows(0)("ProfTAX")
                        Rows("CompLoanInt") = dsHO.Tables(0).Rows(0)("CompLoanInt")
                        Rows("CarAdv") = dsHO.Tables(0).Rows(0)("CarAdv")
                        Rows("CarInt") = dsHO.Tables(0).Rows(0)("CarInt")
                        Rows("HORmrk") = dsHO.Tables(0).Rows(0)("HO_Remarks")
                        Rows("BRRmrk") = dsHO.Tables(0).Rows(0)("BR_Remarks")
                    End If
                    ' Same status mapping as in M: "0" becomes "1" with V017, and anything else
                    ' becomes "-1", both replied from ds.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    End If
                End If
                ' Reached for any other tag, or in M mode when the validity check does not return
                ' "-1". Sets the task name so the screen loads its check lists.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                ' An empty status means neither success nor failure. The reply comes from dsRtn,
                ' so no pay figures are included.
                StrRet(0) = ""
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Deletes a customer in one transaction. FnCusMstAppChk decides whether the child-record
        ''' check runs first; after that the pending records for this record key are deleted and
        ''' then the master row. Element 1 of the result carries the messages built along the way.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim bTrans As Boolean
            Dim dss1 As DataSet
            Dim strUptRet1, strParamValue As String
            Try
                Dim StrDelRet(2), TmpRet(2) As String

                ' Statuses start as success, so only a failing step changes them.
                StrDelRet(0) = "-1"
                TmpRet(0) = "-1"
                dss1 = New DataSet
                strUptRet1 = "-1"
                StrCommitFld = "-1"
                Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' Branch and customer come from the first table of the request, so that table must
                ' be the customer master row.
                StrBrId = ds.Tables(0).Rows(0)("BrId")
                strCusId = ds.Tables(0).Rows(0)("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Unlike FnSetToDB, the record key here is branch and customer, for example
                ' "12|C9". FnDelUnAuthRecs gets it directly, and FnDelCusMst gets it through
                ' ScrMVal in the XML.
                strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
                strTblName = ds.Tables(0).TableName
                ' ds is filled a second time from the same request, after the key values above
                ' were read from it.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ' ScrMVal and MnuID are written into the request before it is serialized, so
                ' FnDelCusMst receives them in strXml.
                ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId

                ' StrDispFld is a field, so MemLName stays there after this call and later calls
                ' on this instance can read it.
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")

                strXml = objTDll.FnDSToXML(ds)

                objtxn.FuncCreateConnection(strUnqID, strconn)

                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' bTrans marks the open transaction for the Finally block until the commit or
                ' rollback below clears it.
                bTrans = True

                ' "-1" from the approval check leads to the child-record check before deleting.
                ' Any other result deletes the pending and master records directly.
                strUptRet1 = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)

                If strUptRet1 = "-1" Then

                    ' FnCusChkChildexist reports child rows as XML in element 1, with ERRORNO and
                    ' VALUE columns read in the loop below.
                    StrDelRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)

                    ' Any child record blocks the delete, and each reported row becomes a
                    ' validation message.
                    If StrDelRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrDelRet(0) <> "-1" Then

                        dss1 = objTDll.FnXMLToDS(StrDelRet(1))

                        ' Each row appends one VALIDATION message, and StrDelRet(1) is rebuilt on
                        ' every pass, so after the loop it holds all of them.
                        For IntVald = 0 To dss1.Tables(0).Rows.Count - 1

                            strParamValue = objTDll.FNReadResource(dss1.Tables(0).Rows(IntVald)!ERRORNO, strlang, "MSG")
                            strParamValue = clsXMLMessage.FnAssgnMsgParam(dss1.Tables(0).Rows(IntVald)!VALUE, strParamValue)

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dss1.Tables(0).Rows(IntVald)!ERRORNO, "VALIDATION", strParamValue)

                            StrDelRet(0) = "0"
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next
                    Else
                        ' Pending records for this menu and key are deleted first. The master row
                        ' is deleted only if that step returned "-1".
                        StrDelRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If StrDelRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If StrDelRet(0) = "-1" Then
                            ' The XML sent here is the reserialized request carrying ScrMVal and
                            ' MnuID. The operation tag, branch, customer and language go with it.
                            StrDelRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If StrDelRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            If StrDelRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                                StrDelRet(0) = "-1"
                                StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                ' A failed master delete reports the data layer's message in place
                                ' of the messages gathered so far.
                                strerrmsg = StrDelRet(1)
                                StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                            ' Code "1" marks a failed pending-record delete. The caller only sees
                            ' "-1" or "0" in TmpRet(0), so the messages are what tell the cases
                            ' apart.
                            StrDelRet(0) = "1"
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    ' Same delete sequence as the branch above, without the child-record check. A
                    ' change to one sequence has to be made in the other as well.
                    StrDelRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If StrDelRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrDelRet(0) = "-1" Then
                        StrDelRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If StrDelRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If StrDelRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            StrDelRet(0) = "-1"
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrDelRet(1)
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        StrDelRet(0) = "1"
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If


                ' The caller gets "-1" only when every step passed. Any other outcome, including
                ' existing child records, gives "0" plus the message XML.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    bTrans = False
                    TmpRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    bTrans = False
                    TmpRet(0) = "0"
                End If
                ' Element 1 carries whichever reply the chosen branch built, so the caller gets
                ' messages on success and on failure.
                TmpRet(1) = StrDelRet(1)
                Return TmpRet
            Catch
                Throw
            Finally
                ' bTrans is still True only when an exception skipped the commit or rollback
                ' above.
                If bTrans = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Returns the entries for strPurpose as dataset XML from ObjWELNONO.FnRtnListItem. The
        ''' connection opened here is closed in Finally.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                ' ColRtnCusID takes parameter names and colval the matching values, added at the
                ' same positions so they pair up.
                Dim ColRtnCusID, colval As New Collection
                Dim DsTmp As New DataSet
                ' The request is parsed into ds because the LCharge branch reads CUS_tShrAcctMst
                ' from it.
                Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)

                If (strPurpose = "LCharge") Then

                    ' For LCharge, the product ID is passed as @P_PrdID. A missing row or a DBNull
                    ' value sends "Manual". If the table has no PrdID column, strPrdId keeps its
                    ' earlier value.
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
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
                    ColRtnCusID.Add("@P_PrdID")
                    colval.Add(strPrdId)
                End If


                ' Purposes other than LCharge pass empty collections.
                ObjWELNONO.FuncInitComp()
                ' The result is kept in the field DsObj as well as being serialized for the return
                ' value.
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colval, ColRtnCusID)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)
                Return FnRtnListItem
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Handles events from three controls. TXTConstCode looks up the constitution,
        ''' CBOCustomerType redraws the layout, and TXTPrdID checks the product and loads its
        ''' charges. Successful paths add task rows to TBLOMTASK in dsRtn through FntaskMember and
        ''' Fntask, and the method returns the array held in strLclRet.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Dim dss, dsM As DataSet
            Dim strCustMst, strItemCatg As String
            Try
                Dim args(2) As String
                dss = New DataSet
                ' strLclRet is a field. Writing "-1" into it first gives a success status to
                ' events from controls that match none of the branches.
                strLclRet(0) = "-1"
                Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' These reads need CUS_tCusMst and CUS_tShrAcctMst with a first row for every
                ' event, even for controls that do not use the values.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")

                Dim strconstcode As Object
                Dim strconstCodval, strCustTypeHdn As String
                Dim dra As DataRow


                strconstcode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

                ' Closed in Finally on every exit.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' The lookup runs only for TXTConstCode with a non-empty code. An empty code adds
                ' no message and no task rows.
                If strconstcode <> "" And ctrlname = "TXTConstCode" Then
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strconstcode)
                    dss = objTDll.FnXMLToDS(strLclRet(1))
                    ' A reply with no table or no rows sets status "0", which leads to the V002
                    ' message below.
                    If dss.Tables.Count = 0 OrElse dss.Tables(0).Rows.Count = 0 Then strLclRet(0) = "0"
                    If strLclRet(0) = "-1" Then
                        dss = objTDll.FnXMLToDS(strLclRet(1))
                        ' "Individual" gives "I" and any other constitution type gives "O". That
                        ' letter picks the field layout in Fntask.
                        If dss.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            strconstCodval = "I"
                        Else
                            strconstCodval = "O"
                        End If
                        ' ConstypeHdn keeps the constitution type on the screen so that the
                        ' TXTPrdID event can pick the layout again.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dss.Tables(0).Rows(0)("ConstType")

                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            ' FntaskMember rebuilds TBLOMTASK from scratch, so it has to run
                            ' before Fntask. In the other order the rows Fntask adds would be
                            ' lost.
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If

                        Call Fntask(dsRtn, "", strconstCodval)


                    Else
                        ' V002 takes the screen caption of ConstCode as its parameter, so the
                        ' message names the field as it appears on the screen.
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strCustMst = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strCustMst)
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                If ctrlname = "CBOCustomerType" Then


                    ' The layout follows the posted CustomerType. A value other than "Member" or
                    ' "Non Member" skips FntaskMember, so Fntask then writes into whatever
                    ' TBLOMTASK the request carried.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If

                    ' Changing the customer type always uses the individual layout "I".
                    Call Fntask(dsRtn, "", "I")
                End If
                If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                    ' strLclRet now holds the array returned by FuncIsValidProduct, and its
                    ' element 0 decides the branch.
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                    If strLclRet(0) = "-1" Then
                        dsM = New DataSet
                        ' The member-type lookup uses the posted PrdID. Only the table count is
                        ' checked, so a returned table must have a first row.
                        dsM = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")))
                        If dsM.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsM.Tables(0).Rows(0)("HasRepatriate")
                            ' ShrType set here from the product's short description is the value
                            ' the approval path later maps to the membership letter.
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsM.Tables(0).Rows(0)("PrdShrtDesc")

                            ' ConstypeHdn is what the TXTConstCode event left on the screen.
                            ' Anything other than "Individual", including an empty value, picks
                            ' layout "O".
                            If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then

                                strCustTypeHdn = "I"
                            Else
                                strCustTypeHdn = "O"
                            End If

                            If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                Call FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                Call FntaskMember(dsRtn, "NonMem")
                            End If

                            Call Fntask(dsRtn, "", strCustTypeHdn)

                        End If

                        ' Charge IDs are fetched whether or not the member-type lookup returned a
                        ' table.
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        ' The string status is compared with the number -1, so it is converted to
                        ' a number first. A non-numeric status would throw here.
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""

                            ' Charge IDs are joined with "|" and replace whatever ChargeId
                            ' already holds. Example: rows C1, C2 and C3 give "C1|C2|C3"; a single
                            ' row gives "C1".
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti) Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dra = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    dra("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                                Else
                                    dra = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    dra("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                                End If
                            Next
                        End If
                        ' The status is success once the product is valid, whatever the charge
                        ' fetch returned.
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strItemCatg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strItemCatg)
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                ' The final reply replaces strLclRet(1), including the message set in the V002
                ' branches. Those messages still reach the caller through strerrmsg.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Appends one TBLOMTASK row per control to the passed dataset, changing it in place;
        ''' callers here ignore the return value. The flags in each call are enable, visible,
        ''' read-only, row hide and clear.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Dim bnull As Boolean

            Try
                bnull = False

                ' "U" and "H" behave as "ReadOnly".
                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"

                ' AM locks the constitution and product fields, then continues into the editable
                ' layout below.
                If strmode = "AM" Then
                    Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
                End If

                ' Any mode other than "ReadOnly" after the mapping above, including "" and "AM",
                ' lays out editable controls.
                If strmode <> "ReadOnly" Then
                    ' "I" shows the individual detail fields; any other value hides their rows.
                    If strCons = "I" Then
                        ' Flags "y","y","n","n","n" mean enabled, visible, writable, row shown,
                        ' not cleared. The trailing True makes each call add its own row instead
                        ' of overwriting the last one.
                        Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                    Else
                        ' Hidden layout: disabled, invisible and row hidden, so individual fields
                        ' do not show for other constitutions.
                        Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)
                    End If
                Else

                    If strCons = "I" Then
                        ' Read-only individual layout: the controls stay visible but are disabled
                        ' and read-only.
                        Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                    Else
                        ' Read-only layout for other constitutions: disabled, invisible, read-only
                        ' and row hidden.
                        Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Rebuilds TBLOMTASK with seven string columns and one blank row, then adds rows for the
        ''' membership fields. "Mem" shows them, "NonMem" hides them, and any other value leaves
        ''' only the blank row. Calls in this class pass no mode, so they get the editable layout.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

            Dim bnull As Boolean
            Dim colm As DataColumnCollection
            Dim drow As DataRow
            Dim strTaskName As String
            Try

                bnull = False
                ' Remove by name throws when the table is not there, so the incoming dataset must
                ' already carry TBLOMTASK. Rebuilding the table drops every task row added
                ' earlier, which is why callers run this method before Fntask.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' The blank row is added before the columns exist, so every column in it ends up
                ' DBNull. FnTaskGroup then adds its rows after it.
                drow = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(drow)
                colm = ds.Tables("TBLOMTASK").Columns
                With colm
                    ' These seven columns are the ones FnTaskGroup writes. A TBLOMTASK built
                    ' without any of them makes FnTaskGroup throw.
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With

                strTaskName = ""
                ' "Mem" selects ShowMemDet and "NonMem" selects HideMemDet. The mode matters only
                ' for ShowMemDet.
                If strCusType = "Mem" Then
                    strTaskName = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strTaskName = "HideMemDet"
                Else
                    strTaskName = ""
                End If


                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"

                If strTaskName = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then

                        ' Read-only member layout: every control is visible but disabled, and
                        ' LBLAcctID and CBOWhetherRepatriate are also read-only.
                        Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                        ' The landing and leaving fields appear only when WhetherRepatriate is
                        ' exactly "Yes".
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                        Else
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                        End If
                    Else
                        ' Editable member layout: controls are enabled and visible, with LBLAcctID
                        ' and CBOWhetherRepatriate kept read-only.
                        Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                        Else
                            ' Without repatriation these fields stay enabled but are hidden
                            ' together with their rows.
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                        End If
                    End If

                ElseIf strTaskName = "HideMemDet" Then
                    ' HideMemDet ignores the mode and WhetherRepatriate. Each control listed here
                    ' is enabled but hidden with its row.
                    Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
                End If
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Each FuncGetXMLString call in this class receives this schema, and so does the data
        ''' layer object before the approval update in FnSetToDB.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(value As String)
                _ScrXmlSchema = value
            End Set
        End Property
        ''' <summary>
        ''' Supplies the captions used in the V002 and P010 messages. It is also passed to the
        ''' customer master update, to FnCheckChildApprvl and to objBL.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(value As String)
                _ScrXmlCaption = value
            End Set
        End Property
        ''' <summary>
        ''' An empty current value is treated as a sequence not yet set up, so it is initialized
        ''' before the first draw. An existing sequence returns its next value for strlocation.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim strval As String
                Dim strReturn As String

                With objseq
                    ' The current value is read with an empty location, whatever strlocation
                    ' holds.
                    strval = .GetCurrentValue(strUnqID, Purpose, "")
                    If (strval = "") Then

                        Call .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", "1", "", "", "", "", 0)
                        ' The first draw passes strPrefx and strSuffx with an empty location.
                        ' Later draws pass strlocation with no prefix or suffix.
                        strReturn = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")

                        ' The sequence reply is XML, and the Value of its first row is returned.
                        Return objTDll.FnXMLToDS(strReturn).Tables(0).Rows(0)("Value")

                    Else
                        strReturn = .GetNextValue(strUnqID, Purpose, strlocation)

                        Return objTDll.FnXMLToDS(strReturn).Tables(0).Rows(0)("Value")
                    End If
                End With
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK of dsTask. The table must already exist with
        ''' the seven columns FntaskMember creates, or the writes throw. The function sets no return
        ''' value.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim intCounter As Integer
                Dim drTmp As DataRow

                ' This is the index of the last row, or -1 for an empty table. Without
                ' IsNewDataRow, an empty table makes Rows(-1) throw.
                intCounter = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                ' With IsNewDataRow, each call appends its own row after the blank row that
                ' FntaskMember creates. Without it, the last row is overwritten. Example: a table
                ' holding one blank row gets its first control at index 1.
                If IsNewDataRow = True Then
                    intCounter = intCounter + 1
                    ' Example: with IsNewDataRow on an empty table, intCounter becomes 0 and a row
                    ' is added at index 0.
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intCounter Then
                        drTmp = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(drTmp)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(intCounter)("CTLID") = CtlID
                ' Nothing for a Char is Chr(0), so an omitted flag and Chr(0) both store an empty
                ' string. Callers here pass "y" or "n".
                If Not yRnEnable = Nothing Then
                    ' The Char is stored into the string column as a one-letter string such as
                    ' "y".
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("ENABLE") = ""
                End If
                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("VISIBLE") = ""
                End If
                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("READONLY") = ""
                End If
                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("ROWHIDE") = ""
                End If
                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("CLEARCTL") = ""
                End If
                ' VB string equality treats Nothing and "" alike, so both store an empty
                ' FOCUSTOCTRL.
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCounter)("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Takes the next number and writes it back with SetNextValue. When the reply's Changed is
        ''' not "0", its Value replaces the number taken. Returns Nothing when the sequence reply
        ''' has no rows.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim ds, ds1 As New DataSet
                Dim strSeqNo As String
                With objseq
                    ' The next number is drawn for this purpose and branch, under the caller's
                    ' connection key.
                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            strSeqNo = ds.Tables(0).Rows(0)("Value")
                            ds1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqNo, strPurpose, "", strBrID))
                            ' The SetNextValue reply is indexed without count checks, so it must
                            ' contain a table with a row.
                            If ds1.Tables(0).Rows(0)("Changed") <> "0" Then
                                strSeqNo = ds1.Tables(0).Rows(0)("Value")
                            End If
                            ' Example: a drawn "105" with a reply of Changed "1" and Value "106"
                            ' returns "106"; with Changed "0" it returns "105".
                            Return strSeqNo
                        End If
                    End If
                End With
            Catch
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Reads the next number without calling SetNextValue, so nothing is written back.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim ds, ds1 As New DataSet
                Dim strSeqNo As String

                With objseq
                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                    ' Only the row count is checked, so a reply with no table throws here. A table
                    ' with no rows returns Nothing.
                    If ds.Tables(0).Rows.Count > 0 Then

                        strSeqNo = ds.Tables(0).Rows(0)("Value")
                        Return strSeqNo
                    End If
                End With
            Catch
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Adds approval and audit columns to every ITEMDET row of one address. For NC, GC and A, a
        ''' "0" from FnChkApprv means auto approval stamped "Auto". Otherwise NC and GC leave the
        ''' row unapproved and sent to edit, while A still approves without the stamp. MC sets only
        ''' the modified-by user and date. Creator and time are set for every operation.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim dstmp As New DataSet
                Dim strXMLAdd As String
                Dim tbltmp As New DataTable
                Dim strauth(2) As String
                ' Every call below targets ITEMDET, so the parsed XML must produce a table of that
                ' name.
                dstmp = objTDll.FnXMLToDS(strAddsXml)

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ' FnChkApprv is checked for this menu. Status "0" stamps auto approval; any
                    ' other status leaves the row for approval and sent to edit.
                    strauth = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strauth(0) = "0" Then
                        Call FnAssignToDS(dstmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        Call FnAssignToDS(dstmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(dstmp, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dstmp, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dstmp, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' FnAssignToDS skips empty values, so these calls only make sure the
                        ' columns exist.
                        Call FnAssignToDS(dstmp, "LSTAPPRVDBY", "", "ITEMDET")
                        Call FnAssignToDS(dstmp, "LSTAPPRVDDT", "", "ITEMDET")
                        Call FnAssignToDS(dstmp, "APPROVE", "N", "ITEMDET")
                        Call FnAssignToDS(dstmp, "REJECT", "", "ITEMDET")
                        Call FnAssignToDS(dstmp, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    ' Purpose, ID and SubID go only onto NC, GC and A rows. These are the values
                    ' that tie each address to its customer.
                    Call FnAssignToDS(dstmp, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(dstmp, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(dstmp, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    Call FnAssignToDS(dstmp, "LSTMODBY", AccessdBy, "ITEMDET")
                    Call FnAssignToDS(dstmp, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    strauth = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strauth(0) = "0" Then
                        Call FnAssignToDS(dstmp, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        Call FnAssignToDS(dstmp, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(dstmp, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dstmp, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dstmp, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        Call FnAssignToDS(dstmp, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dstmp, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dstmp, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    Call FnAssignToDS(dstmp, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(dstmp, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(dstmp, "SUBID", SubID, "ITEMDET")
                End If
                ' An existing CRTDBY or CRTDDT column is written only in row 0, because
                ' FnAssignToDS fills every row only for a new column.
                Call FnAssignToDS(dstmp, "CRTDBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dstmp, "CRTDDT", AccessdDt, "ITEMDET")
                ' The result is attribute-form XML. FnSetToDB joins these fragments into one
                ' address set before writing them.
                strXMLAdd = objTDll.FnXMLInAttrFrmt(dstmp)
                Return strXMLAdd
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sets one column on a named table, adding it as a string column when it is missing.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim j As Integer
            Try
                ' TblNumber is a table name, not an index, so the default "0" looks up a table
                ' named "0". Callers in this class always pass a name.
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For j = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not (ItmVal = "") Then
                            DSet.Tables(TblNumber).Rows(j)(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If Not (ItmVal = "") Then
                        ' For an existing column, only row 0 is written. A new column gets the
                        ' value in every row instead. An empty value writes nothing in either case.
                        DSet.Tables(TblNumber).Rows(0)(ItmName) = ItmVal.ToString
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Always adds the column, so it throws when ItmName already exists. Writes row 0 only.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try

                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                ' The first table must have a row; an empty table throws here after the column has
                ' already been added.
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds the column only when no column has exactly that name, then writes the value into
        ''' every row. An empty value leaves the rows as they are.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim j As Integer
            Dim blnFnd As Boolean = False
            Try
                ' StrTblNum is also a table name, with default "0". The search compares names with
                ' =, so it is case-sensitive, unlike DataTable's own name lookups.
                For j = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(j).ColumnName = strItmName Then
                        blnFnd = True
                        Exit For
                    End If
                Next
                If Not blnFnd = True Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If

                ' Example: a four-row ITEMDET grid stamped with "U1" gets "U1" in all four rows,
                ' even when the column already existed. FnAssignToDS would write only row 0 in
                ' that case.
                For j = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not (strItmVal = "") Then
                        DSet.Tables(StrTblNum).Rows(j)(strItmName) = strItmVal.ToString
                    End If
                Next


            Catch
                Throw
            Finally

            End Try
        End Function
    End Class
End Namespace
