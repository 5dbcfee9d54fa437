Imports System.Xml
Imports WELNONO.CUS.DAL
Imports WELNONO.CUS.BL
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN.clsTRWelnoNo
Imports WELNONO.WELNONOGEN.TTUniqueID
Imports WELNONO.DAL_WELNONO
Imports WELNONO.FAS
Imports WELNONOFRW.FRW.TTDraft
Imports System.Globalization
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DALAppropriation
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_Reports
Imports WELNONO.OM_Reports

Namespace OM_CustInfo
    Public Class OM_CUSInstLdgr
        ''' <summary>
        ''' Culture passed to Convert.ToString in FnGetTxnDetForEdit, so instrument, value and
        ''' availability dates in the edit grid come out in hi-IN formatting rather than in the
        ''' server's current culture.
        ''' </summary>
        Dim cul As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("hi-IN", True)
        Dim StrRtn() As String = New String(2) {}

        '' <Dataset> 
        Dim dsGLHd, dsDum, dsCus, dsApproval, dsHdrUnqDet, dsResult, dsHdrDet As DataSet
        ''' <summary>
        ''' Environment variable collections filled by every FuncGetXMLString call. Values are read
        ''' with FnRtnEntColValue and changed with FnChngEntColValues (task name, record status,
        ''' operation tag, modified-by details). A change reaches the page only when a later
        ''' FuncSetXMLString rebuilds the screen XML from these collections.
        ''' </summary>
        Dim ColnEntVar() As Collection
        ''' <summary>
        ''' Operation tag read from evOprtnTag in FnAsgnXMLToStrVar; it picks the branch taken in
        ''' FnFetchFrmDB, FnSetToDB, FnConfirm, FnSelect and FnGetTxnDetForEdit. It can be rewritten
        ''' in memory: FnFetchFrmDB turns "N" into "M" for IDH fetches, and FnGrabOprIdFrmPrnt sets
        ''' "N" when the parent operation has instrument group 0.
        ''' </summary>
        Dim strOperation As String
        ''' <summary>
        ''' Parameter values and their SQL parameter names for FnRtnListItem. The two collections
        ''' are filled in step, so the Nth value belongs to the Nth name.
        ''' </summary>
        Dim colParam As Collection
        Dim colparamName As Collection
        ''' <summary>
        ''' strIDHFetch mirrors TBLCONTROL CHKForIDH. When it is "Y", a new-mode fetch is treated as
        ''' modify, FnInsertTransDet keeps the incoming InsGrpID instead of zeroing it, and
        ''' FnUpdateTransDet inserts instead of updating and then queues an unauthorised record. The
        ''' flag is also passed on to the record-status and ledger selects.
        ''' </summary>
        Dim strMnuId, strIDHFetch As String
        ''' <summary>
        ''' Primary key of the draft or unauthorised record, copied from TBLCONTROLDEF HDU_PK_ID.
        ''' FnFetchForHDU reads the record with it, and the GC confirm path deletes the draft with
        ''' it.
        ''' </summary>
        Dim strPKID As String
        ''' <summary>
        ''' strScrMnVal is the screen key value, built in FnAsgnXMLToStrVar in the field order named
        ''' by strScrKeyVal (OprID|BrID|PrdID|AcctID|BusnDt). FnSetDraft stores it as the key of a
        ''' newly inserted draft.
        ''' </summary>
        Dim strScrMnVal, strScrKeyVal As String
        ''' <summary>
        ''' Filled from evBrId in FnAsgnXMLToStrVar and from EVBRID in FnCallFrmUIEvent. It is the
        ''' branch passed to posting, history, key and approval calls, and in new and modify mode it
        ''' is written into the header BrID.
        ''' </summary>
        Dim strOprBrID As String ''Hold BrID for both User Login and Operation BR.
        Dim strAcctID As String
        Dim strScrChangXML As String
        Dim strMode As String
        Dim strCrtdBy, strCrtdDt As String
        Dim strBusnDt As String
        Dim strVchEntry As String
        Dim inti, intj As Integer
        Dim strCyID As String
        Dim strVchNo, strVchType As String
        Dim strTxnID As String
        Dim strFASTxnID As String
        Dim strFASID() As String
        Dim strBsnsXML As String
        Dim strGLHeadXML As String
        Dim stroprID As String
        Dim strPrdID As String
        Dim strAcctNo As String
        ''' <summary>
        ''' Instrument group of the ledger entry being worked on. It starts as the header InsGrpID
        ''' and is replaced by the group returned from posting, approval or the unauthorised record.
        ''' FnRtnXMLForApprvl puts it into the approval XML, so it has to be current before any
        ''' approval call.
        ''' </summary>
        Dim IntInsGrp As Integer
        Dim strsetlmntID As String

        ''' <summary>
        ''' strJVNo is cleared on every FnAsgnXMLToStrVar and passed into the ledger select. It is
        ''' then overwritten with the TxnJVNo of each header group in turn, so it ends with the last
        ''' group's value.
        ''' </summary>
        Dim strHdrPK, strJVNo As String
        ''' <summary>
        ''' Schema string handed to every FuncGetXMLString parse; callers set it through
        ''' ScrXmlSchema.
        ''' </summary>
        Dim XMLSchema As String

        Dim _ScrXmlCaption As String
        ''' <summary>
        ''' Caption XML for the screen. FnGetMsg, FnReadCaption and rule validation use it to name
        ''' fields in user messages, and the posting component receives it through
        ''' ObjILP.ScrXmlCaption before each post.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                ScrXmlCaption = _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

        Public Property ScrXmlSchema() As String
            Get
                ScrXmlSchema = XMLSchema
            End Get
            Set(ByVal Value As String)
                XMLSchema = Value
            End Set
        End Property

        ''' <summary>
        ''' Message XML built up by FuncAppendMessage during a request and put into the returned
        ''' screen XML by FuncSetXMLString. Several paths replace it outright with the text returned
        ''' by validation or posting instead of appending to it.
        ''' </summary>
        Dim StrErrMsg As String
        Dim strResult() As String
        Dim strUserID, strLogDt, strUniqueID, strConn, strLinkID, strMsgID, strLang, strLogDate As String
        Dim strTxnFlg, strSendToEdit, strAppTag, strDelXml As String
        ''' <summary>
        ''' Report code used by Fnprint. It is set to CM40 only for print options other than TCSH
        ''' and BCSH; otherwise it keeps its current value. An unset value compares equal to "" in
        ''' VB, which leads to the V245 message.
        ''' </summary>
        Dim StrRptCode As String

        ''' <summary>
        ''' Print path, reached from FnSetToDB with operation "P". After rule validation it picks a
        ''' report and turns each parameter row from FnGetParamByOrder into a "Name=value" string.
        ''' It then asks the report viewer for a report location and returns the screen XML with
        ''' that location in TBLCONTROLDEF URL. Element 0 of the result is "-1" on success or "0" on
        ''' failure; element 1 is the rebuilt screen XML.
        ''' </summary>
        Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)
            Try
                Dim strResult(2) As String
                Dim strParamValue(3) As String
                Dim StrRptPath As String = ""
                Dim dsRptDet, dsRptCopy As New DataSet()
                Dim StrRetrn(2) As String
                strResult(0) = "-1"
                Dim StrParam() As String
                Dim StrParamSec() As String
                Dim StrParamTblName() As String
                Dim StrError As String

                ' Reparses the incoming XML into ColnEntVar and dsCus, so parameter values below
                ' come from the request being printed. strBsnsXML was already set from BOXML by
                ' FnAsgnXMLToStrVar in FnSetToDB.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)


                ' With an empty BOXML nothing is validated or printed, and the method returns "-1"
                ' with only the rebuilt XML.
                If strBsnsXML <> "" Then
                    dsRptDet = objTdll.FnXMLToDS(strBsnsXML, "")
                    ' Element-format copy of the business XML; it becomes the value of every
                    ' parameter whose section is "X".
                    Dim strtemp As String = objTdll.FnXMLInEltFrmt(dsRptDet)

                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    ''Validate Print Option
                    Dim dsOptn As New DataSet
                    ' The print option is read from column Option in the first table of the BOXML
                    ' dataset. With an empty BOXML, dsOptn has no tables and the report code is
                    ' left as it was.
                    If dsCus.Tables("TBLCONTROL").Rows(0)("BOXML") <> "" Then
                        dsOptn = objTdll.FnXMLToDS(dsCus.Tables("TBLCONTROL").Rows(0)("BOXML"), "")
                    End If
                    strParamValue(0) = "-1"
                    ScrXmlCaption = ScrXmlCaption
                    Dim strValidn As String = strXML
                    ' The screen XML is wrapped in a MAINTAG element before rule validation, the
                    ' same wrapping used by the insert and update paths.
                    strValidn = "<MAINTAG>" & strValidn & "</MAINTAG>"
                    strResult = ObjBRVal.FnBrValidation(strMnuId, strValidn, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID, "", "")
                    If strResult(0) = "-1" Then
                        If dsOptn.Tables.Count > 0 Then
                            Dim strPrintOption As String = dsOptn.Tables(0).Rows(0)("Option")
                            ' UCase makes the test case-insensitive, so "tcsh" and "TCSH" both
                            ' skip the CM40 assignment.
                            If UCase(strPrintOption) <> "TCSH" And UCase(strPrintOption) <> "BCSH" Then
                                StrRptCode = "CM40"
                            End If
                        End If
                        If StrRptCode <> "" Then
                            strResult = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                            If strResult(0) = "-1" Then

                                dsRptCopy = objTdll.FnXMLToDS(strResult(1), "")
                                Dim i As Integer
                                ' Three parallel arrays sized to the parameter rows; index i of
                                ' each array holds the name, table and field of the same
                                ' parameter.
                                Dim FName() As String = New String(dsRptCopy.Tables(0).Rows.Count - 1) {}
                                Dim FNameAlias() As String = New String(dsRptCopy.Tables(0).Rows.Count - 1) {}
                                Dim FTblName() As String = New String(dsRptCopy.Tables(0).Rows.Count - 1) {}

                                Dim strSec As String
                                For i = 0 To dsRptCopy.Tables(0).Rows.Count - 1
                                    FName(i) = dsRptCopy.Tables(0).Rows(i)("ParameterName")
                                    FTblName(i) = dsRptCopy.Tables(0).Rows(i)("ParamTblName")
                                    FNameAlias(i) = dsRptCopy.Tables(0).Rows(i)("ParameterField")
                                    strSec = dsRptCopy.Tables(0).Rows(i)("ParamSection")
                                    ' The section decides where the value comes from: D reads the
                                    ' first row of the named dsCus table, H reads an environment
                                    ' variable, X passes the whole business XML and V uses the
                                    ' literal ParamValue. Any other section leaves only the bare
                                    ' name. For example, a D row with name P1, table T and field F
                                    ' whose value is 500 becomes "P1=500", and a blank value
                                    ' becomes "P1=Null".
                                    If strSec = "D" Then
                                        FName(i) = FName(i) & "=" & FnGetFldValues(dsCus, FTblName(i), FNameAlias(i))
                                    ElseIf strSec = "H" Then
                                        FName(i) = FName(i) & "=" & objBnkSysGen.FnRtnEntColValue(ColnEntVar, FNameAlias(i))
                                    ElseIf strSec = "X" Then
                                        FName(i) = FName(i) & "=" & strtemp
                                    ElseIf strSec = "V" Then
                                        FName(i) = FName(i) + "=" + dsRptCopy.Tables(0).Rows(i)("ParamValue")
                                    End If
                                Next
                                ' The connection is closed before ViewReport is called; the
                                ' Finally block closes it again on every exit path.
                                objTxn.FuncCloseConnection(strUniqueID)
                                StrRptPath = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, FName, Nothing, Nothing)
                                strResult(0) = "-1"
                                ' The report location goes back to the page in TBLCONTROLDEF URL,
                                ' and the rebuilt XML below carries it.
                                dsCus.Tables("TBLCONTROLDEF").Rows(0)("URL") = StrRptPath
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                            Else
                                ' Failure to read the report parameters reports V002; element 1 is
                                ' filled by the final FuncSetXMLString below.
                                strResult(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")

                            End If
                        Else
                            strResult(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                        End If
                    Else
                        strResult(0) = "0"
                        ' On rule failure, the validation result text replaces StrErrMsg instead
                        ' of being appended to it.
                        StrErrMsg = strResult(1)
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                    End If

                End If

                ' The screen XML is rebuilt once more on every path, so element 1 always carries
                ' the latest dsCus and messages, whatever branch set it earlier.
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return strResult
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        ''' <summary>
        ''' Returns FieldName from the first row of the first table whose TableName equals
        ''' TableName. Empty or whitespace-only values come back as the text "Null", so report
        ''' parameters receive "Null" rather than an empty string. If no table has that name, the
        ''' loop ends and the function returns Nothing. A matching table without rows throws on
        ''' Rows(0).
        ''' </summary>
        Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
            Try
                Dim intSLNo As Integer
                Dim objVal As Object
                For intSLNo = 0 To Ds.Tables.Count - 1
                    If Ds.Tables(intSLNo).TableName = TableName Then
                        objVal = Ds.Tables(intSLNo).Rows(0).Item(FieldName)
                        If Len(Trim(objVal)) = 0 Then objVal = "Null"
                        Return objVal
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Shared fields. StrtblNm names the header table for message captions. Strapprove and
        ''' StrReject are the approve and reject flags collected in FnGetTxnDetForEdit and handed to
        ''' FnReturnRecStatusTxn. OprtnType is the operation type looked up for the current
        ''' operation ID.
        ''' </summary>
        Dim StrtblNm, StrFldNm, StrMsgParam, strerrmsg1, Strapprove, StrReject, OprtnType As String
        ''' <summary>
        ''' Loads appropriation amounts for the header account into TBLCONTROL ActualApp when the
        ''' account is entered. It returns "-1" when the caller may continue. When the lookup
        ''' answers with a single-column row, it returns that cell, which FnCallFrmUIEvent shows as
        ''' a validation message. An account already present in the cached ActualApp XML is not
        ''' fetched again.
        ''' </summary>
        Private Function FnFetchAppropDet() As String
            Try
                Dim DsAppropDet, DsActualApp As New DataSet
                ' Both values are read from the screen's TBLCONTROL row, so the working copies
                ' start as whatever the page last sent.
                strPendingApp = dsCus.Tables("TBLCONTROL").Rows(0)("PendingApp")
                strActualApp = dsCus.Tables("TBLCONTROL").Rows(0)("ActualApp")

                stroprID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID")
                ' Operation type for the operation ID, passed to FnGetODAmt below.
                OprtnType = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                If strActualApp <> "" Then
                    DsActualApp = objTdll.FnXMLToDS(strActualApp, "")
                    Dim newDV As DataView = New DataView(DsActualApp.Tables(0))
                    ' The filter on the table's DefaultView matches header AcctID, PrdID and BrID
                    ' as quoted strings. A count of zero means this account is not yet in the
                    ' cached appropriation XML.
                    newDV.Table.DefaultView.RowFilter = "AcctID='" & dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID") & "' and " & "PrdID='" & dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") & "' and " & "BrID='" & dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID") & "'"
                    If newDV.Table.DefaultView.Count = 0 Then
                        DsAppropDet = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType), "")
                        If strActualApp = "" Then
                            strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(DsAppropDet)
                        Else
                            Dim strtemp As String
                            ' Merges two appropriation documents as text. Dropping the new
                            ' document's opening <Apprptn> and putting the rest in place of the
                            ' old closing </Apprptn> appends the new records inside the old root:
                            ' "<Apprptn><A/></Apprptn>" plus "<Apprptn><B/></Apprptn>" gives
                            ' "<Apprptn><A/><B/></Apprptn>". The merge relies on both documents
                            ' using Apprptn as their root.
                            strtemp = objTdll.FnXMLInAttrFrmt(DsAppropDet).Replace("<Apprptn>", "")
                            strActualApp = strActualApp.Replace("</Apprptn>", strtemp)
                            dsCus.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                            dsCus.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                        End If
                        Return "-1"
                    Else
                        Return "-1"
                    End If
                Else
                    ' No cached XML yet. The fetched result replaces ActualApp only when it has
                    ' rows and more than one column. An empty result returns "-1" and leaves
                    ' TBLCONTROL untouched.
                    DsAppropDet = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType), "")
                    If DsAppropDet.Tables.Count <> 0 Then
                        If DsAppropDet.Tables(0).Rows.Count <> 0 Then
                            If DsAppropDet.Tables(0).Columns.Count <> 1 Then
                                strActualApp = objTdll.FnXMLInAttrFrmt(DsAppropDet)
                                dsCus.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                                dsCus.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
                                Return "-1"
                            Else
                                ' A single-column result is treated as a message: both cached
                                ' strings are cleared and the first cell is returned as the
                                ' message code.
                                dsCus.Tables("TBLCONTROL").Rows(0)("PendingApp") = ""
                                dsCus.Tables("TBLCONTROL").Rows(0)("ActualApp") = ""
                                Return DsAppropDet.Tables(0).Rows(0).Item(0)
                            End If
                        End If
                    End If
                    Return "-1"
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Rebuilds appropriation amounts for one header group when a saved entry is reopened.
        ''' FnGetTxnDetForEdit calls it once per group, passing a view whose DefaultView is filtered
        ''' to that group's lines, and account keys come from row 0 of that view. For view and
        ''' history, amounts come from the view query by product and instrument group. Otherwise
        ''' live overdue amounts are fetched, charges are added and the amounts already entered in
        ''' the saved lines are taken off the pending figures. The result is written to TBLCONTROL
        ''' PendingApp and ActualApp.
        ''' </summary>
        Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
            Try
                Dim DsAppropDetEdit, DsActualApp As New DataSet
                strPendingApp = dsCus.Tables("TBLCONTROL").Rows(0)("PendingApp")
                strActualApp = dsCus.Tables("TBLCONTROL").Rows(0)("ActualApp")
                stroprID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID")
                OprtnType = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
                If strActualApp <> "" Then
                    DsActualApp = objTdll.FnXMLToDS(strActualApp, "")
                    Dim newDV As DataView = New DataView(DsActualApp.Tables(0))
                    ' Account keys come from the group's first line, so the cache check is per
                    ' account, branch and product, not per group.
                    newDV.Table.DefaultView.RowFilter = "AcctID='" & DView.Table.DefaultView(0)("AcctID") & "' and " & "PrdID='" & DView.Table.DefaultView(0)("PrdID") & "' and " & "BrID='" & DView.Table.DefaultView(0)("BrID") & "'"
                    If newDV.Table.DefaultView.Count = 0 Then
                        ' "V" and "H" use the view query only; no charges or deductions apply to
                        ' them.
                        If strOperation = "V" Or strOperation = "H" Then
                            DsAppropDetEdit = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0)("PrdID"), strBusnDt, IntInsGrp), "")
                        Else
                            DsAppropDetEdit = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType), "")
                            ' Fn_SAM_sFrameChrgs changes DsAppropDetEdit itself through its ByRef
                            ' argument, so any charges it adds are present in the rows the loop
                            ' below walks.
                            Fn_SAM_sFrameChrgs(strUniqueID, DView, DsAppropDetEdit)
                            Dim i, j As Integer
                            Dim dblTemp As Double
                            ' Each appropriation record is matched to saved lines on BrID, PrdID,
                            ' AcctID and OptnTypeID; VB's And evaluates all four comparisons. A
                            ' saved amount comes first off PrevPendingAmt, and any remainder comes
                            ' off CurrPendingAmt. With PrevPendingAmt 100, CurrPendingAmt 50 and
                            ' TxnAmt 120, previous becomes 0, the remainder 20 leaves current at
                            ' 30, and PendAmt becomes 30. With TxnAmt 80, previous becomes 20,
                            ' current stays 50, and PendAmt is 70. A remainder larger than
                            ' CurrPendingAmt sets it to 0 and the excess is dropped.
                            For i = 0 To DsAppropDetEdit.Tables("ApprRec").Rows.Count - 1
                                For j = 0 To DView.Table.DefaultView.Count - 1
                                    If DsAppropDetEdit.Tables("ApprRec").Rows(i)("BrID") = DView.Table.DefaultView(j)("BrID") And DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrdID") = DView.Table.DefaultView(j)("PrdID") And DsAppropDetEdit.Tables("ApprRec").Rows(i)("AcctID") = DView.Table.DefaultView(j)("AcctID") And DsAppropDetEdit.Tables("ApprRec").Rows(i)("OptnTypeID") = DView.Table.DefaultView(j)("OptnTypeID") Then
                                        dblTemp = Math.Round(CDbl(DView.Table.DefaultView(j)("TxnAmt")), 2)
                                        ' OptnAmt shows the saved line amount, rounded to two
                                        ' places.
                                        DsAppropDetEdit.Tables("ApprRec").Rows(i)("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView(j)("TxnAmt")), 2)
                                        If dblTemp <= DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt") Then
                                            DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt") = Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) - dblTemp
                                            dblTemp = 0
                                        Else
                                            dblTemp = Math.Round(dblTemp - CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2)
                                            DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt") = 0
                                        End If
                                        If dblTemp <= DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt") Then
                                            DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt") = Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) - dblTemp
                                            dblTemp = 0
                                        Else
                                            DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt") = 0
                                        End If
                                    End If
                                Next
                                ' PendAmt is recomputed for every record, matched or not, as the
                                ' sum of the two pending parts rounded to two places.
                                DsAppropDetEdit.Tables("ApprRec").Rows(i)("PendAmt") = Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) + Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2)
                            Next
                        End If
                        If strActualApp = "" Then
                            strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(DsAppropDetEdit)
                        Else
                            Dim strtemp As String
                            ' Same text merge as in FnFetchAppropDet: the new records are placed
                            ' inside the existing Apprptn root.
                            strtemp = objTdll.FnXMLInAttrFrmt(DsAppropDetEdit).Replace("<Apprptn>", "")
                            strActualApp = strActualApp.Replace("</Apprptn>", strtemp)
                        End If
                    End If
                Else
                    ' No cached XML: the same fetch and deduction run, and the result replaces
                    ' ActualApp outright when it has at least one row.
                    If strOperation = "V" Or strOperation = "H" Then
                        DsAppropDetEdit = objTdll.FnXMLToDS(ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0)("PrdID"), strBusnDt, IntInsGrp), "")
                    Else
                        DsAppropDetEdit = objTdll.FnXMLToDS(ObjApprptn.FnGetODAmt(strUniqueID, DView.Table.DefaultView(0)("AcctID"), DView.Table.DefaultView(0)("PrdID"), DView.Table.DefaultView(0)("BrID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID"), strBusnDt, strBusnDt, OprtnType), "")
                        Fn_SAM_sFrameChrgs(strUniqueID, DView, DsAppropDetEdit)
                        Dim i, j As Integer
                        Dim dblTemp As Double
                        For i = 0 To DsAppropDetEdit.Tables("ApprRec").Rows.Count - 1
                            For j = 0 To DView.Table.DefaultView.Count - 1
                                If DsAppropDetEdit.Tables("ApprRec").Rows(i)("BrID") = DView.Table.DefaultView(j)("BrID") And DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrdID") = DView.Table.DefaultView(j)("PrdID") And DsAppropDetEdit.Tables("ApprRec").Rows(i)("AcctID") = DView.Table.DefaultView(j)("AcctID") And DsAppropDetEdit.Tables("ApprRec").Rows(i)("OptnTypeID") = DView.Table.DefaultView(j)("OptnTypeID") Then
                                    dblTemp = Math.Round(CDbl(DView.Table.DefaultView(j)("TxnAmt")), 2)
                                    DsAppropDetEdit.Tables("ApprRec").Rows(i)("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView(j)("TxnAmt")), 2)
                                    If dblTemp <= DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt") Then
                                        DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt") = Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2) - dblTemp
                                        dblTemp = 0
                                    Else
                                        dblTemp = Math.Round(dblTemp - CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2)
                                        DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt") = 0
                                    End If
                                    If dblTemp <= DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt") Then
                                        DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt") = Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) - dblTemp
                                        dblTemp = 0
                                    Else
                                        DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt") = 0
                                    End If
                                End If
                            Next
                            DsAppropDetEdit.Tables("ApprRec").Rows(i)("PendAmt") = Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("CurrPendingAmt")), 2) + Math.Round(CDbl(DsAppropDetEdit.Tables("ApprRec").Rows(i)("PrevPendingAmt")), 2)
                        Next
                    End If
                    If DsAppropDetEdit.Tables.Count <> 0 Then
                        If DsAppropDetEdit.Tables(0).Rows.Count <> 0 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(DsAppropDetEdit)
                        End If
                    End If

                End If
                ' These assignments run on every path and write the working copies back. Any
                ' ActualApp value that Fn_SAM_sFrameChrgs stored during its loop is replaced here.
                ' Because the charges were added to DsAppropDetEdit itself, the final string still
                ' contains them.
                dsCus.Tables("TBLCONTROL").Rows(0)("PendingApp") = strPendingApp
                dsCus.Tables("TBLCONTROL").Rows(0)("ActualApp") = strActualApp
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Entry point for loading the screen. It parses the request, refreshes all state fields
        ''' through FnAsgnXMLToStrVar and branches on the operation. New mode prepares an empty
        ''' entry, while view, unauthorised, modify, history and draft modes read the stored entry
        ''' through FnSelect. The second element of the returned array is the rebuilt screen XML.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim StrRetVal(2) As String
                ' FnAsgnXMLToStrVar parses the XML again into a new dataset through its ByRef
                ' argument and rewrites strXml with TxnSrc "M", so dsCus and strXml below are
                ' those replaced copies.
                dsCus = New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)

                ' Only the in-memory tag changes; evOprtnTag in the environment collection keeps
                ' "N".
                If strIDHFetch = "Y" And strOperation = "N" Then
                    strOperation = "M"
                End If
                Select Case strOperation
                    Case "N"
                        strConn = objBConfg.GetCnStr
                        objTxn.FuncCreateConnection(strUniqueID, strConn)
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFields")
                        ' Except under menu CM56, the next certificate number is fetched into
                        ' CertNo. An empty result gives V017 and marks the result "0", and that
                        ' "0" survives the later "-1" assignment.
                        If strMnuId <> "CM56" Then
                            strCertRetVal = objDalTxn.FnSHARES_sGetCurCerNum(strUniqueID, "Cert")
                            If strCertRetVal(0) = "-1" Then
                                tempds = objTdll.FnXMLToDS(strCertRetVal(1), "")
                                If tempds.Tables.Count <= 0 Then
                                    StrRetVal(0) = "0"
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "ERROR", objTdll.FNReadResource("V017", strLang, "MSG"), "")
                                Else
                                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CertNo") = tempds.Tables(0).Rows(0)("CurrentVal")
                                End If
                            End If
                        End If

                        ' Checks whether the operation is allowed for this menu and branch. When
                        ' it is not, V031 is reported with the OprID caption and nothing else is
                        ' loaded.
                        strResult = ObjDalBusnValdn.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                        If strResult(0) = "-1" Then
                            dsDum = New DataSet
                            strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                            If strResult(0) = "-1" Then
                                dsDum = objTdll.FnXMLToDS(strResult(1), "")
                            End If
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                            ' If the product lookup failed, dsDum has no tables, so PrdID and
                            ' AppropReq are blanked. A table with no rows leaves the header as it
                            ' came in.
                            If dsDum.Tables.Count <> 0 Then
                                If dsDum.Tables(0).Rows.Count <> 0 Then
                                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                                    dsCus.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CyID") = strCyID
                                    dsCus.Tables("TBLCONTROL").Rows(0)("OprtnMode") = strOperation
                                    ' A new entry starts in instrument group 1.
                                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = 1

                                End If
                            Else
                                dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = ""
                                dsCus.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                            End If

                            ' For product ID "46" the task list also carries TskBshrCtrl;
                            ' FnCallFrmUIEvent tests the same product ID when the account is
                            ' entered.
                            If dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = "46" Then
                                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskBshrCtrl|TskEditKeyFields")
                            End If
                            ' Writes a task instruction that moves focus to the account field,
                            ' overwriting the last TBLOMTASK row.
                            FnTaskGroup(dsCus, "TXTAcctID", , , , , , "TXTAcctID")
                            ' Keeps a "0" set by the certificate lookup; otherwise marks success.
                            If StrRetVal(0) <> "0" Then StrRetVal(0) = "-1"
                        Else
                            StrRetVal(0) = "0"
                            Dim StrTempMsg As String
                            StrTempMsg = objXMLMsg.FnGetMsg("V031", strLang, "OprID", StrtblNm, _ScrXmlCaption)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", StrTempMsg, "")
                        End If
                        objTxn.FuncCloseConnection(strUniqueID)

                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                    ' The stored-record modes share FnSelect. On any result but "0", the toolbar
                    ' change flag is set to "P|Y" before the XML is rebuilt.
                    Case "V", "U", "M", "H", "G"
                        StrRetVal = FnSelect(strXml)
                        If StrRetVal(0) <> "0" Then
                            dsCus.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "P|Y"
                            StrRetVal(0) = "-1"
                        End If
                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                End Select

                Return StrRetVal
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Entry point for saving. FnAsgnXMLToStrVar runs first and rewrites strXml with TxnSrc
        ''' "M", so every handler receives that XML and the state fields it set. Confirm, approve
        ''' and reject tags go through FnConfirm, draft tags save a draft, "VR" rejects and "P"
        ''' prints. Any other tag returns an array whose elements are Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim StrRetVal(2) As String
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)
                Select Case strOperation
                    Case "NC", "MC", "GC", "A", "R"
                        StrRetVal = FnConfirm(strXml, AllowOverride)
                    Case "NF", "GF"
                        ' Snapshot of the screen dataset taken before the draft is saved.
                        strScrChangXML = objTdll.FnDSToXML(dsCus)
                        StrRetVal = FnSetDraft(strXml)
                    Case "VR"
                        StrRetVal = FnReject(strXml, AllowOverride)
                    Case "P"
                        StrRetVal = Fnprint(strXml, AllowOverride)
                End Select
                Return StrRetVal
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Deletes the ledger entry for the current instrument group, branch and business date in
        ''' one transaction. Outside menus CM54, CM55 and CM56, the share reversal flag is also
        ''' updated in that transaction, so it commits or rolls back with the delete. On failure,
        ''' the second element of the delete result is used as the message code.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim StrRetVal(2) As String
                Dim strDelResult(2) As String
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Marks that a transaction is open, so the Catch block knows to roll back.
                strTxnFlg = "Y"
                StrRetVal = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, IntInsGrp, "CUS", "Y")

                If strMnuId <> "CM54" And strMnuId <> "CM55" And strMnuId <> "CM56" Then
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("ShrSusTxnID") Then
                        ShrSusTxnID = dsCus.Tables("TBLCONTROL").Rows(0)("ShrSusTxnID")
                    End If
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("BusnsDate") Then
                        BusnsDate = dsCus.Tables("TBLCONTROL").Rows(0)("BusnsDate")
                        ' The suspense business date is reparsed with CDate and passed on as
                        ' day/month/four-digit-year text. A value CDate cannot read throws, and
                        ' Catch then rolls back the transaction.
                        BusnsDate = CDate(BusnsDate).ToString("dd/MM/yyyy")
                    End If
                    StrBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                    strPrdID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                    InsGrpID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID")
                    objDalTxn.FnShr_UpdateIsRvrsl(strUniqueID, StrBrID, strPrdID, strOperation, ShrSusTxnID, BusnsDate)
                End If

                ' The commit decision rests on the delete result alone; the reversal update's
                ' result is not checked.
                If StrRetVal(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    strDelResult(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
                Else
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    strDelResult(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrRetVal(1), "Process", objTdll.FNReadResource(StrRetVal(1), strLang, "MSG"), "")
                End If
                strDelResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return strDelResult
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Returns dropdown list items as XML. The unique ID is built from menu, user and
        ''' date-time, the same way as in FnAsgnXMLToStrVar. "BSOPR" filters by menu and branch with
        ''' an empty operation ID. "CY" and any other purpose pass empty parameter collections.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                dsCus = New DataSet
                colParam = New Collection
                colparamName = New Collection
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
                strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDate = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strUniqueID = strMnuId & strUserID & strLogDate
                Select Case strPurpose
                    Case "BSOPR"
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                        colParam.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                        colParam.Add("")
                        colparamName.Add("@p_MnuID")
                        colparamName.Add("@p_BrID")
                        colparamName.Add("@p_OprID")
                    Case "CY"
                End Select
                objBnkSys.FuncInitComp()
                dsCus = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, colParam, colparamName)
                Return objTdll.FnDSToXML(dsCus)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads ParentXML into a DataSet with DTD processing prohibited and no resolver, so no
        ''' DTDs or external entities are fetched; the schema is inferred from the document. A
        ''' Nothing ParentXML makes the StringReader constructor throw.
        ''' </summary>
        Private Function FnGetParentXmlInDS() As DataSet
            Try
                Dim dsParent As DataSet = New DataSet()
                Dim srParent As System.IO.StringReader = New System.IO.StringReader(ParentXML)
                Dim xrSettings As New XmlReaderSettings()
                xrSettings.DtdProcessing = DtdProcessing.Prohibit
                xrSettings.XmlResolver = Nothing
                Using xrParent As XmlReader = XmlReader.Create(srParent, xrSettings)
                    dsParent.ReadXml(xrParent, XmlReadMode.Auto)
                End Using
                Return dsParent
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Removes the parent screen's pending unauthorised record, using the parent menu, key
        ''' value and branch that FnGetParentDetls stored. FnApproveTransDet calls it after a full
        ''' approval when a parent menu is set.
        ''' </summary>
        Private Function FnDelParentFrmUnAuth()
            Dim Objret As Object
            Try
                Dim IsRetVal(2) As String
                Dim dsParent As New DataSet
                Dim strXML As String
                Dim P_XmlDs As DataSet
                objApprval.FnDeleteUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)
            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Parent-screen keys filled by FnGrabOprIdFrmPrnt and FnGetParentDetls; strPrntScrMVal is
        ''' the "BrID|AcctID" key of the parent account.
        ''' </summary>
        Dim StrPrntCusId, StrPrntAcctID, StrPrntBrID, StrPrntPrdId, strPrntScrMVal, strParentMnuId As String

        ''' <summary>
        ''' Copies the parent account's operation into the header. It reads the parent account
        ''' master from ParentXML, asks the DAL for the operation at the entry branch and business
        ''' date, and writes OprID and its display name. An instrument group of 0 switches the
        ''' screen to new mode, in both the environment tag and strOperation; any other value
        ''' becomes the header InsGrpID. Only the first row of each result is used.
        ''' </summary>
        Private Function FnGrabOprIdFrmPrnt(ByRef dsCus As DataSet)
            Dim objRet As Object
            Dim strId As DataSet = New DataSet()
            Dim dsParent As DataSet
            Dim strEntBrID, strBsnsDt As String
            Dim strPrntOprID() As String = New String(2) {}
            dsParent = New DataSet
            ' The parent XML is read before the Try, so a missing CUS_tShrAcctMst table throws
            ' before any connection is opened.
            dsParent = FnGetParentXmlInDS()
            strEntBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrPrntPrdId = dsParent.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            StrPrntAcctID = dsParent.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            strBsnsDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                strPrntOprID = objDalTxn.Fn_CUS_sSelOprtnIDFrmPrnt(strUniqueID, strEntBrID, StrPrntPrdId, StrPrntAcctID, strBsnsDt)

                If strPrntOprID(0) = "-1" Then
                    strId = objTdll.FnXMLToDS(strPrntOprID(1), "")
                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID") = strId.Tables("Table").Rows(0)("OprtnID")
                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DOprID") = strId.Tables("Table").Rows(0)("OprtnName")
                    If strId.Tables("Table").Rows(0)("InsGrpID") = 0 Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                        strOperation = "N"
                    Else
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = strId.Tables("Table").Rows(0)("InsGrpID")

                    End If
                End If
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        '<<<<<VIEW FUNCTION(S)>>>>>
        '<Purpose>		:	To Initialize the Controls/Var in the html Page 
        '<EndFunctionSpec>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Prepares a fresh screen. It clears the record status, defaults business date, branch
            ' and currency from the environment, and sets the operating branch in TBLCONTROL.
            ' Screen CS19 opened from menu CM20 is remapped to menu CM19 in both the environment
            ' and strMnuId. CS19 with a parent menu set pulls its operation from the parent
            ' account.
            Try
                Dim StrRetVal(2) As String
                Dim XMLStr As String = ""

                dsCus = New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)


                ' DataSet table lookup by name is case-insensitive when only one table matches, so
                ' "Cus_tShrInstLdgrHdr" finds the same table the other methods use.
                dsCus.Tables("Cus_tShrInstLdgrHdr").Rows(0)("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsCus.Tables("Cus_tShrInstLdgrHdr").Rows(0)("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsCus.Tables("Cus_tShrInstLdgrHdr").Rows(0)("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
                dsCus.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")


                If strScrID = "CS19" And strMnuId = "CM20" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evMnuId", "CM19")
                    strMnuId = "CM19"
                End If

                ' ParentMnuId is set only by FnGetParentDetls or by the caller through the
                ' property, so that value has to be in place before FnInitPage runs for this
                ' branch to be taken.
                If strScrID = "CS19" And ParentMnuId <> "" Then
                    FnGrabOprIdFrmPrnt(dsCus)
                End If

                StrRetVal(0) = "-1"
                StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

                Return StrRetVal

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' For screen CS19, loads the parent screen's pending record into ParentXML and
        ''' rule-validates it under the parent menu; any other screen returns "-1" at once. The
        ''' parent key is "BrID|AcctID" from the header, and the parent menu is looked up by
        ''' product.
        ''' </summary>
        Private Function FnGetParentDetls() As String()
            Dim strRetVal(2) As String
            Dim dtParentXml As New DataTable
            Dim strUnAuthXML As String
            Dim dsUnauth As DataSet
            Try
                If strScrID = "CS19" Then
                    StrPrntBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                    StrPrntPrdId = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                    StrPrntAcctID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID")
                    StrPrntCusId = StrPrntAcctID
                    strPrntScrMVal = StrPrntBrID & "|" & StrPrntAcctID
                    strRetVal = objDalTxn.Fn_SAM_sGetParentMnuID(strUniqueID, StrPrntPrdId)
                    If strRetVal(0) = "-1" Then
                        strParentMnuId = strRetVal(1)
                        ParentMnuId = strRetVal(1) 'Property
                        strRetVal = objApprval.FnFetchFrmUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)
                        If strRetVal(0) = "-1" Then
                            dsUnauth = New DataSet
                            dsUnauth = objTdll.FnXMLToDS(strRetVal(1), "")
                            ' The unauthorised record holds the parent screen XML as text in its
                            ' first cell, so it is parsed a second time. MnuID and ScrMVal are
                            ' then overwritten so the XML identifies the parent screen before
                            ' GetXml serialises it.
                            strUnAuthXML = dsUnauth.Tables(0).Rows(0).Item(0)
                            dsUnauth = objTdll.FnXMLToDS(strUnAuthXML, "")
                            dsUnauth.Tables("TBLCONTROL").Rows(0)("MnuID") = strParentMnuId
                            dsUnauth.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strPrntScrMVal
                            strUnAuthXML = dsUnauth.GetXml
                            ParentXML = strUnAuthXML
                            ' The returned array is the validation result, so callers see the
                            ' parent's rule failures directly.
                            strRetVal = ObjBRVal.FnBrValidation(strParentMnuId, ParentXML, strOperation, strUniqueID, strLang, False, "", "", "", "", "")
                        End If
                    End If
                Else
                    strRetVal(0) = "-1"
                End If
                Return strRetVal
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Handles a field event from the page. In new mode the task list is reset, and for product
        ''' "46" the certificate and distinctive number fields are zeroed. Entering an account
        ''' validates its status, loads appropriation amounts, fills the image customer ID and share
        ''' amount, and steers focus. Entering the share count fetches the distinctive number range.
        ''' "btnHidden" only returns success, and any other control moves focus to the account
        ''' field.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strRetVal(2) As String
                Dim dsVal As New DataSet
                Dim dsAcctState As New DataSet
                dsCus = New DataSet
                Dim dsState As New DataSet
                Dim dsshrvalues As New DataSet
                Dim strshrValues(2) As String
                Dim dsShrAmt As New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)
                ' An empty AcctID skips the account branch; the event then falls through to the
                ' final Else, which only sets focus.
                strAcctID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID")
                strOprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID")
                If strOperation = "N" Then
                    If dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = "46" Then
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFields|TskBshrCtrl")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CertNo") = "0"
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DistFrom") = "0"
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DistTo") = "0"
                    Else
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFields")
                    End If
                End If
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                If CtrlID = "TXTAcctID" And strAcctID <> "" Then
                    ' The account status check uses the operation ID set by FnAsgnXMLToStrVar and
                    ' the header keys. A "0" result carries ERRORNO, CTRL and VALUE rows, rendered
                    ' in the Else branch.
                    strRetVal = objDalTxn.Fn_CUS_sValdAcctStat(strUniqueID, stroprID, dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID"), dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID"), strMnuId, strOprBrID)
                    If strRetVal(0) <> "0" Then

                        ' "-1" lets the entry continue; any other value is a message code from the
                        ' appropriation lookup.
                        strRetVal(0) = FnFetchAppropDet()
                        If strRetVal(0) <> "-1" Then
                            FnTaskGroup(dsCus, "TXTAcctID", , , , , "Y", "TXTAcctID")
                            ' The account field is cleared (clear flag "Y"), and the returned code
                            ' is looked up in resources as the message text.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strRetVal(0), "VALIDATION", objTdll.FNReadResource(strRetVal(0), strLang, "MSG"), "")
                            strRetVal(0) = "0"
                        Else
                            Dim IsRetVal(2) As String
                            Dim strAcctBrID As String
                            strAcctID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID")
                            strAcctBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                            strPrdID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                            IsRetVal = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strAcctBrID, strPrdID, strAcctID)
                            If IsRetVal(0) = "-1" Then
                                dsCus.Tables("TBLCONTROL").Rows(0)("CusID") = IsRetVal(1)
                            End If
                            If dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = "46" Then
                                dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("NoOfShr") = 1
                                ' Two task instructions: the first overwrites the last TBLOMTASK
                                ' row with the share-count field disabled, and the second appends
                                ' a new row that focuses the account field.
                                FnTaskGroup(dsCus, "TTNNoOfShr", "N")
                                FnTaskGroup(dsCus, "TXTAcctID", , , , , , "TXTAcctID", True)
                            Else
                                FnTaskGroup(dsCus, "TXTAcctID", , , , , , "TXTAcctID")
                            End If


                        End If
                        ' Runs whether the appropriation check passed or not. The first row's
                        ' ShareAmount for the product and business date is copied to the header,
                        ' and for product "46" also to TBLCONTROL.
                        strshrValues = objDalTxn.Fn_CUS_sGetShrAmt(strUniqueID, dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID"), strBusnDt)
                        dsshrvalues = objTdll.FnXMLToDS(strshrValues(1), "")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("ShrAmt") = dsshrvalues.Tables(0).Rows(0)("ShareAmount")
                        If dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = "46" Then
                            dsCus.Tables("TBLCONTROL").Rows(0)("ShareAmount") = dsshrvalues.Tables(0).Rows(0)("ShareAmount")
                        End If
                        If strRetVal(0) <> "0" Then strRetVal(0) = "-1"
                    Else
                        strRetVal(0) = "0"
                        FnTaskGroup(dsCus, "TXTAcctID", , , , , "Y", "TXTAcctID")
                        dsVal = objTdll.FnXMLToDS(strRetVal(1), "")
                        ' Each failure row becomes a message: the text for ERRORNO with the CTRL
                        ' caption, then a space and the VALUE column.
                        For inti = 0 To dsVal.Tables(0).Rows.Count - 1
                            Dim strTmp As String
                            strTmp = objXMLMsg.FnGetMsg(dsVal.Tables(0).Rows(inti).Item("ERRORNO"), strLang, dsVal.Tables(0).Rows(inti).Item("CTRL"), StrtblNm, _ScrXmlCaption)
                            strTmp = strTmp + " " + dsVal.Tables(0).Rows(inti).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsVal.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strTmp, "")
                        Next
                    End If

                ElseIf CtrlID = "btnHidden" Then
                    strRetVal(0) = "-1"
                ElseIf CtrlID = "TTNNoOfShr" Then
                    strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                    Noofshares = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("NoOfShr")
                    ' FnGetDistinctValues returns Nothing when the lookup fails or returns no
                    ' tables; only the second case adds V017.
                    dsState = FnGetDistinctValues(Noofshares, strMnuId)
                    If dsState Is Nothing Then
                        strRetVal(0) = "0"
                    Else
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DistFrom") = dsState.Tables(0).Rows(0)("DistinctFrom")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DistTo") = dsState.Tables(0).Rows(0)("DistinctTo")
                        strRetVal(0) = "-1"
                    End If

                Else
                    FnTaskGroup(dsCus, "TXTAcctID", , , , , , "TXTAcctID")
                    strRetVal(0) = "-1"
                End If
                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                objTxn.FuncCloseConnection(strUniqueID)
                Return strRetVal
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''TaskGroupName:EntryControl ,CommonAcctID
        ''<Function> 
        ''<purpose>         :To Enable, Disable, Show or Hide set of controls (task)</purpose>
        ''<input>           :dsTask - Dataset which holds the control details</input>
        ''<input>           :yRnEnable - Is Enable required ?</input>
        ''<input>           :yRnVisible - Is Visible required ?</input>
        ''<input>           :yRnRowHide - Is row hide required ? Used only in Grid holding controls</input>
        ''<input>           :yRnClearCtl - Is controls needs to be cleared</input>
        ''<input>           :CtlID - Control ID of the Grid</input>
        ''<input>           :FocusToCtlID - Focus to be set.</input>
        ''<input>           :IsNewDataRow - Is new data row to be created.</input>
        ''<output>          :</output>
        ''<remarks></remarks>
        ''<EndFunctionSpec>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            ' Writes one control instruction into TBLOMTASK: the control ID, the enable, visible,
            ' read-only, row-hide and clear flags, and the control to focus. Unsupplied Char
            ' arguments are Nothing, which VB compares as Chr(0), so each missing flag is stored
            ' as an empty string. By default the last existing row is overwritten; IsNewDataRow
            ' appends a row, so one response can carry several instructions.
            Try
                ' Without IsNewDataRow the table needs at least one row; an empty table gives
                ' index -1, and the row access below throws.
                Dim intCtlLoop As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim rowNew As DataRow
                If IsNewDataRow = True Then
                    intCtlLoop = intCtlLoop + 1
                    ' With IsNewDataRow the index equals the row count, so this test always holds
                    ' and a row is appended. For example, with 3 rows the index is 3, and a fourth
                    ' row is added and written.
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intCtlLoop Then
                        rowNew = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(rowNew)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("CTLID") = CtlID
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("CLEARCTL") = ""
                End If
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intCtlLoop).Item("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Confirms a new entry or a draft. After the business check and rule validation, it posts
        ''' the ledger entry inside a transaction. It then writes either the history record (when
        ''' the approval check set strAppTag) or an unauthorised record, deletes the source draft
        ''' for "GC" and updates share certificate and distinctive-number data. The entry commits
        ''' only if the final result is "-1". strTxnStatus "Y" marks failures whose messages are
        ''' already set, so only other failures add E001.
        ''' </summary>
        Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim StrRetVal(2) As String
                Dim dsBRvalidation, dsCart, dsAcctMst, dsHdr, dsImage, dsHdrCount, dsUnqID, ds As DataSet
                Dim strUnAuthXML As String = ""
                Dim dtGrid As DataTable = New DataTable()
                Dim argval As Boolean = True
                Dim dsCust As DataSet
                Dim strResult(2) As String
                Dim StrvalRetVal(4) As String
                Dim strValidn As String
                Dim strTxnStatus As String = "N"
                Dim X_Ds, Y_Ds, W_Ds, Z_Ds As DataSet
                Dim Errds As New DataSet
                Dim P_YDs As New DataSet
                Dim StrRetVal_Nofshares(2) As String
                Dim strNoofShares As String
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
                ' An empty BOXML leaves the result "0" with strTxnStatus "N", so the E001 branch
                ' below reports it.
                If strBsnsXML <> "" Then
                    strValidn = strXML
                    strValidn = "<MAINTAG>" & strValidn & "</MAINTAG>"
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    ''Make Approval Tag Y if Operation is Doing thru Approval.
                    StrRetVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                    ' FnChkApprvTXN answering "0" sets strAppTag "Y", which sends the posted entry
                    ' to the history table instead of the unauthorised queue. The approval XML
                    ' carries the incoming IntInsGrp at this point.
                    If StrRetVal(0) = "0" Then
                        strAppTag = "Y"
                    End If

                    StrtblNm = "CUS_tShrInstLdgrHdr"
                    If strIDHFetch <> "Y" Then
                        ' Outside IDH fetches, the header instrument group is set to 0. The XML is
                        ' rebuilt right after, so posting receives that 0.
                        dsCus.Tables(StrtblNm).Rows(0)("InsGrpID") = 0
                    End If

                    strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                    ScrXmlCaption = _ScrXmlCaption
                    StrFldNm = "AcctID"
                    ' The DAL business check runs first. Only "-1" continues to the rule engine;
                    ' any other result is parsed as ERRORNO/CTRL/VALUE rows.
                    strResult = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                    If strResult(0) = "-1" Then
                        strResult = ObjBRVal.FnBrValidation(strMnuId, strValidn, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, "", "", "", "")
                        ' Any rule result other than "0" opens the transaction and posts.
                        If strResult(0) <> "0" Then
                            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                            strTxnFlg = "Y"
                            ObjILP.ScrXmlCaption = ScrXmlCaption
                            StrvalRetVal = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "CUS", "", AllowOverride, 0)
                            If (StrvalRetVal(0) = "-1") Then
                                strResult(0) = "-1"
                                StrErrMsg = StrvalRetVal(4)
                                ' Posting returns the instrument group in element 1 and its
                                ' message XML in element 4. The new group ID is what the history
                                ' insert and the approval XML below use.
                                IntInsGrp = StrvalRetVal(1)
                                If strAppTag = "Y" Then
                                    strResult = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                                Else
                                    strResult = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                                End If
                            Else
                                strResult(0) = "0"
                                StrErrMsg = StrvalRetVal(1)
                                strTxnStatus = "Y"
                            End If
                        Else
                            strResult(0) = "0"
                            StrErrMsg = strResult(1)
                            strTxnStatus = "Y"
                        End If

                        ' For draft confirmation, the draft keyed by strPKID is deleted in the
                        ' same transaction. A failed delete adds P027 and marks the status, so the
                        ' entry is rolled back.
                        If strOperation = "GC" And argval = True Then
                            strResult = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                            If strResult(0) = "0" Then
                                strResult(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                                strTxnStatus = "Y"
                            End If
                        End If
                    Else
                        dsBRvalidation = objTdll.FnXMLToDS(strResult(1), "")
                        For inti = 0 To dsBRvalidation.Tables(0).Rows.Count - 1
                            Dim strTmp As String
                            strTmp = objXMLMsg.FnGetMsg(dsBRvalidation.Tables(0).Rows(inti).Item("ERRORNO"), strLang, dsBRvalidation.Tables(0).Rows(inti).Item("CTRL"), StrtblNm, _ScrXmlCaption)
                            strTmp = strTmp + " " + dsBRvalidation.Tables(0).Rows(inti).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsBRvalidation.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strTmp, "")
                        Next
                        strTxnStatus = "Y"
                    End If
                Else
                    strResult(0) = "0"
                End If

                ' Share bookkeeping runs only after a successful post and outside menus CM55 and
                ' CM56. The next certificate number is set from CertNo and the distinctive-number
                ' range is advanced by the share count. Except under CM54, the suspense
                ' transaction's reversal flag is also updated. All of this happens in the open
                ' transaction.
                If strResult(0) = "-1" And strMnuId <> "CM55" And strMnuId <> "CM56" Then
                    Noofshares = dsCus.Tables(StrtblNm).Rows(0)("NoOfShr")
                    CurVal = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CertNo")
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("ShrSusTxnID") Then
                        ShrSusTxnID = dsCus.Tables("TBLCONTROL").Rows(0)("ShrSusTxnID")
                    End If
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("BusnsDate") Then
                        BusnsDate = dsCus.Tables("TBLCONTROL").Rows(0)("BusnsDate")
                        BusnsDate = CDate(BusnsDate).ToString("dd/MM/yyyy")
                    End If
                    InsGrpID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID")
                    StrBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                    strPrdID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                    objDalTxn.FnSHARES_sSetNextCerNum(strUniqueID, "Cert", CurVal)
                    objDalTxn.FnSHARES_GetDistinctvalues(strUniqueID, "Dist", Noofshares, strMnuId, strOperation)
                    If strMnuId <> "CM54" Then
                        objDalTxn.FnShr_UpdateIsRvrsl(strUniqueID, StrBrID, strPrdID, strOperation, ShrSusTxnID, BusnsDate)
                    End If
                End If

                If strResult(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    ' After the commit, the screen shows the new group ID and P023 names it
                    ' through FnAssgnMsgParam. P020 or P006 tells whether the entry went to
                    ' history or awaits approval.
                    dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = IntInsGrp
                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IntInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                    If strAppTag = "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                    End If
                    ''Add Insgrpid

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")

                ElseIf strResult(0) = "0" And strTxnStatus = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                Else
                    ' When an entry is rolled back, an instrument group of 0 is set back to 1, so
                    ' the page does not keep the 0 written above.
                    If dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = 1
                    End If
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return strResult
            Catch ex As Exception
                ' Catch rolls back only when this object started a transaction.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function


        ''' <summary>
        ''' Confirms a modified entry. It follows the insert path but calls the update posting. For
        ''' IDH fetches it inserts a new entry instead and queues it as unauthorised. With strAppTag
        ''' "Y" the history record is written as well, and a commit reports P001.
        ''' </summary>
        Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim StrRetVal(2) As String
                Dim strVal(4) As String

                Dim strNarr As String
                Dim strNarr1 As String

                dsHdrUnqDet = New DataSet
                dsHdrDet = New DataSet
                Dim dsBRvalidation As New DataSet
                Dim StrvalRetVal(2) As String
                Dim strValidn As String
                Dim strTxnStatus As String = "N"
                Dim X_Ds, Y_Ds, Z_Ds As DataSet
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)

                If strBsnsXML <> "" Then
                    strValidn = strXML
                    strValidn = "<MAINTAG>" & strValidn & "</MAINTAG>"

                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    ScrXmlCaption = _ScrXmlCaption
                    StrtblNm = "CUS_tShrInstLdgrHdr"

                    StrRetVal = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                    If StrRetVal(0) = "-1" Then

                        StrRetVal = ObjBRVal.FnBrValidation(strMnuId, strValidn, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption, "", "", "", "")
                        If StrRetVal(0) <> "0" Then
                            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                            strTxnFlg = "Y"
                            ObjILP.ScrXmlCaption = ScrXmlCaption
                            If strIDHFetch = "Y" Then
                                strVal = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "CUS", "", AllowOverride, 0)
                            Else
                                strVal = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "CUS", "", AllowOverride, 0)
                            End If
                            If strVal(0) = "-1" Then
                                StrErrMsg = strVal(4)
                                IntInsGrp = strVal(1)
                                If strAppTag = "Y" Then
                                    StrRetVal = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                                End If
                                If strIDHFetch = "Y" Then
                                    StrRetVal = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl)
                                End If
                            Else
                                StrRetVal(0) = "0"
                                StrErrMsg = strVal(1)
                                strTxnStatus = "Y"
                            End If
                        Else
                            StrRetVal(0) = "0"
                            StrErrMsg = StrRetVal(1)
                            strTxnStatus = "Y"
                        End If
                    Else
                        ' Business-check failure rows are rendered as in the insert path. The
                        ' result keeps the DAL's failure value, so the entry is rolled back.
                        dsBRvalidation = objTdll.FnXMLToDS(StrRetVal(1), "")

                        For inti = 0 To dsBRvalidation.Tables(0).Rows.Count - 1
                            Dim strTmp As String
                            strTmp = objXMLMsg.FnGetMsg(dsBRvalidation.Tables(0).Rows(inti).Item("ERRORNO"), strLang, dsBRvalidation.Tables(0).Rows(inti).Item("CTRL"), StrtblNm, _ScrXmlCaption)
                            strTmp = strTmp + " " + dsBRvalidation.Tables(0).Rows(inti).Item("VALUE")
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsBRvalidation.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strTmp, "")
                        Next
                        StrvalRetVal(0) = "0"
                        StrvalRetVal(1) = StrErrMsg
                        strTxnStatus = "Y"
                    End If
                End If

                ' Unlike the insert path, this block runs whatever the validation and posting
                ' outcome, and it does not set the next certificate number. Its effects commit or
                ' roll back with the entry below.
                If strMnuId <> "CM54" And strMnuId <> "CM55" And strMnuId <> "CM56" Then
                    Noofshares = dsCus.Tables(StrtblNm).Rows(0)("NoOfShr")
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("ShrSusTxnID") Then
                        ShrSusTxnID = dsCus.Tables("TBLCONTROL").Rows(0)("ShrSusTxnID")
                    End If
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("BusnsDate") Then
                        BusnsDate = dsCus.Tables("TBLCONTROL").Rows(0)("BusnsDate")
                        BusnsDate = CDate(BusnsDate).ToString("dd/MM/yyyy")
                    End If
                    InsGrpID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID")
                    StrBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                    strPrdID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                    objDalTxn.FnSHARES_GetDistinctvalues(strUniqueID, "Dist", Noofshares, strMnuId, strOperation)
                    objDalTxn.FnShr_UpdateIsRvrsl(strUniqueID, StrBrID, strPrdID, strOperation, ShrSusTxnID, BusnsDate)
                End If

                If StrRetVal(0) = "-1" Then
                    objTxn.FuncCommitTransaction(strUniqueID)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                ElseIf StrRetVal(0) = "0" And strTxnStatus = "N" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)

                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                Else
                    If dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = 1
                    End If
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return StrRetVal

            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        ''' <summary>
        ''' Reads a saved entry and returns it as grid XML, one row per header group with one column
        ''' per GL head, or as a status code. "0" means the record status could not be read or the
        ''' ledger result carries a Msg column; "2" (modify) and "3" (view) mean no ledger data came
        ''' back. Each group's first line also refreshes the header and share fields of dsCus, so
        ''' with several groups those fields end with the last group's values. The record's approve
        ''' and reject flags are left in Strapprove and StrReject.
        ''' </summary>
        Private Function FnGetTxnDetForEdit() As String
            Try
                Dim strTxnDet As String
                Dim dTot As Double
                Dim strStatusFlag As String
                Dim intOfPrntMnuID As Integer = 0
                Dim IntHdrSlno As Integer
                Dim intCount As Integer = 1
                Dim intGrpRow As Integer
                Dim StrRetVal(2) As String
                Dim strNarr() As String
                Dim strNarr1() As String
                dsDum = New DataSet
                dsHdrDet = New DataSet
                dsResult = New DataSet
                dsHdrUnqDet = New DataSet
                Dim dsVoucher As DataSet
                Dim drHeader, drInCart As DataRow
                Dim dvHdr_Cart As DataView
                ' In modify, unauthorised and view mode, product, appropriation flag, branch,
                ' currency and mode are refreshed from the operation, as in new mode of
                ' FnFetchFrmDB.
                If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                    strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID"), strMnuId)
                    If strResult(0) = "-1" Then
                        dsDum = objTdll.FnXMLToDS(strResult(1), "")
                    End If
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                    If dsDum.Tables.Count <> 0 Then
                        If dsDum.Tables(0).Rows.Count <> 0 Then
                            dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = dsDum.Tables(0).Rows(0)("PrdID")
                            dsCus.Tables("TBLCONTROL").Rows(0)("AppropReq") = dsDum.Tables(0).Rows(0)("ShowApprop")
                            dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID") = strOprBrID
                            dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CyID") = strCyID
                            dsCus.Tables("TBLCONTROL").Rows(0)("OprtnMode") = strOperation
                        End If
                    Else
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = ""
                        dsCus.Tables("TBLCONTROL").Rows(0)("AppropReq") = ""
                    End If
                End If

                With dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)
                    stroprID = .Item("OprID")
                    IntInsGrp = .Item("InsGrpID")
                End With

                Dim StrJVType As String
                ' Journal type passed to the select: "Y" for history, "V" for view and "N" for
                ' everything else.
                If strOperation = "H" Then
                    StrJVType = "Y"
                ElseIf strOperation = "V" Then
                    StrJVType = "V"
                Else
                    StrJVType = "N"
                End If

                ' The record status sets the modified flag, user and date in the environment. No
                ' row means "0", and the grid is not built.
                StrRetVal = objDalTxn.Func_CUS_sFetchRecdStat(strUniqueID, strOprBrID, IntInsGrp, strBusnDt, strIDHFetch)
                If StrRetVal(0) <> "0" Then
                    dsDum = objTdll.FnXMLToDS(StrRetVal(1), "")
                    If dsDum.Tables.Count > 0 Then
                        If dsDum.Tables(0).Rows.Count > 0 Then
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0)("SendToEdit"))
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0)("LstModBy"))
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0)("LstModDt"))
                            StrRetVal(0) = "-1"
                        Else
                            StrRetVal(0) = "0"
                        End If
                    Else
                        StrRetVal(0) = "0"
                    End If
                End If


                If StrRetVal(0) <> "0" Then
                    'Initialize Result Dataset
                    FnInitResultDS()

                    ' The ledger result holds the lines in table 0 and one row per header group in
                    ' table 1.
                    StrRetVal = objDalTxn.Fn_CUS_sInstLdgr_SEL(strUniqueID, strOprBrID, strMnuId, stroprID, strBusnDt, IntInsGrp, StrJVType, strJVNo, strIDHFetch)
                    If StrRetVal(0) <> "0" Then
                        dsDum = objTdll.FnXMLToDS(StrRetVal(1), "")
                        If dsDum.Tables.Count <> 0 Then
                            If Not dsDum.Tables(0).Columns.Contains("Msg") Then
                                Dim intTxncnt As Integer = 1 ''For Txn Count.
                                Dim intgrpcnt As Integer = 1
                                Dim intHdr As Integer = 0
                                For intGrpRow = 0 To dsDum.Tables(intgrpcnt).Rows.Count - 1
                                    dvHdr_Cart = New DataView(dsDum.Tables(intHdr))
                                    ' The filter on the lines table's DefaultView selects every
                                    ' line of the group; for example, group row insgrpSlno 2 gives
                                    ' "InsGrpSlNo ='2'". All reads through DefaultView(0) take the
                                    ' group's first line.
                                    dvHdr_Cart.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(intgrpcnt).Rows(intGrpRow).Item("insgrpSlno") & "'"
                                    dvHdr_Cart.RowStateFilter = DataViewRowState.ModifiedCurrent
                                    drHeader = dsResult.Tables(0).NewRow()
                                    dsResult.Tables(0).Rows.Add(drHeader)
                                    ' IntHdrSlno starts at 0 and grows by one per group, so it
                                    ' always points at the row just added.
                                    With dsResult.Tables(0).Rows(IntHdrSlno)
                                        .Item("HeadName") = dvHdr_Cart.Table.DefaultView(0).Item("SetlmntName")

                                        .Item("BrID") = dvHdr_Cart.Table.DefaultView(0).Item("BrID")
                                        .Item("PrdID") = dvHdr_Cart.Table.DefaultView(0).Item("PrdID")
                                        .Item("AcctID") = dvHdr_Cart.Table.DefaultView(0).Item("AcctID")

                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID") = dvHdr_Cart.Table.DefaultView(0).Item("AcctID")
                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID") = dvHdr_Cart.Table.DefaultView(0).Item("BrID")
                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = dvHdr_Cart.Table.DefaultView(0).Item("PrdID")
                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CyID") = dvHdr_Cart.Table.DefaultView(0).Item("CyID")

                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("NoOfShr") = dvHdr_Cart.Table.DefaultView(0).Item("NoOfShr")
                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("ShrAmt") = dvHdr_Cart.Table.DefaultView(0).Item("ShrAmt")
                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CertNo") = dvHdr_Cart.Table.DefaultView(0).Item("CertNo")
                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DistFrom") = dvHdr_Cart.Table.DefaultView(0).Item("DistFrom")
                                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DistTo") = dvHdr_Cart.Table.DefaultView(0).Item("DistTo")
                                        dsCus.Tables("TBLCONTROL").Rows(0)("ShareAmount") = dvHdr_Cart.Table.DefaultView(0).Item("ShareAmount")

                                        If dsCus.Tables("TBLCONTROL").Columns.Contains("ShrSusTxnID") Then
                                            dsCus.Tables("TBLCONTROL").Rows(0)("ShrSusTxnID") = dvHdr_Cart.Table.DefaultView(0).Item("ShrSusTxnID")
                                        End If
                                        If dsCus.Tables("TBLCONTROL").Columns.Contains("SusTxnAmt") Then
                                            dsCus.Tables("TBLCONTROL").Rows(0)("SusTxnAmt") = dvHdr_Cart.Table.DefaultView(0).Item("SusTxnAmt")
                                        End If
                                        If dsCus.Tables("TBLCONTROL").Columns.Contains("BusnsDate") Then
                                            dsCus.Tables("TBLCONTROL").Rows(0)("BusnsDate") = dvHdr_Cart.Table.DefaultView(0).Item("BusnsDate")
                                        End If
                                        .Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                        .Item("InsGrpID") = IntInsGrp
                                        .Item("TxnBranch") = dvHdr_Cart.Table.DefaultView(0).Item("TxnBrID")
                                        .Item("TxnProduct") = dvHdr_Cart.Table.DefaultView(0).Item("TxnPrdID")
                                        .Item("TxnACNo") = dvHdr_Cart.Table.DefaultView(0).Item("TxnAcctNo")
                                        .Item("TxnJVNo") = dvHdr_Cart.Table.DefaultView(0).Item("TxnJVNo")
                                        strJVNo = dvHdr_Cart.Table.DefaultView(0).Item("TxnJVNo")
                                        .Item("TxnChqNo") = dvHdr_Cart.Table.DefaultView(0).Item("InstrNo")
                                        ' DBNull is not Nothing, so null dates also go through
                                        ' Convert.ToString and become empty strings; other values
                                        ' are formatted with cul.
                                        If Not IsNothing(dvHdr_Cart.Table.DefaultView(0).Item("InstrDt")) Then
                                            .Item("TxnChqDt") = Convert.ToString(dvHdr_Cart.Table.DefaultView(0).Item("InstrDt"), cul)
                                        Else
                                            .Item("TxnChqDt") = dvHdr_Cart.Table.DefaultView(0).Item("InstrDt")
                                        End If
                                        .Item("TxnDraweeBnk") = dvHdr_Cart.Table.DefaultView(0).Item("DrawnBnk")
                                        .Item("TxnDraweeBrn") = dvHdr_Cart.Table.DefaultView(0).Item("DrawnBr")
                                        .Item("TxnInFavour") = dvHdr_Cart.Table.DefaultView(0).Item("TxnInFavourOf")
                                        .Item("GLType") = dvHdr_Cart.Table.DefaultView(0).Item("GLHeadIdCD")
                                        .Item("GLHead") = dvHdr_Cart.Table.DefaultView(0).Item("GLHead")

                                        If Not IsNothing(dvHdr_Cart.Table.DefaultView(0).Item("ValueDt")) Then
                                            .Item("ValueDt") = Convert.ToString(dvHdr_Cart.Table.DefaultView(0).Item("ValueDt"), cul)
                                        Else
                                            .Item("ValueDt") = dvHdr_Cart.Table.DefaultView(0).Item("ValueDt")
                                        End If
                                        If Not IsNothing(dvHdr_Cart.Table.DefaultView(0).Item("AvailDt")) Then
                                            .Item("AvailDt") = Convert.ToString(dvHdr_Cart.Table.DefaultView(0).Item("AvailDt"), cul)
                                        Else
                                            .Item("AvailDt") = dvHdr_Cart.Table.DefaultView(0).Item("AvailDt")
                                        End If
                                        .Item("Narration") = dvHdr_Cart.Table.DefaultView(0).Item("Narration")
                                        .Item("Option") = dvHdr_Cart.Table.DefaultView(0).Item("SetGLHeadID")
                                        .Item("PKID") = dvHdr_Cart.Table.DefaultView(0).Item("PK_ID") ''Pk so that when approved Srl.no are tobe checked
                                        .Item("IDHID") = dvHdr_Cart.Table.DefaultView(0).Item("IDHID")
                                        .Item("AutoCr") = dvHdr_Cart.Table.DefaultView(0).Item("AutoCr")
                                        .Item("GLHeadGrp") = dvHdr_Cart.Table.DefaultView(0).Item("GLHeadGrp")
                                        .Item("VchType") = dvHdr_Cart.Table.DefaultView(0).Item("VchType")
                                        .Item("InsGrpSlNo") = dvHdr_Cart.Table.DefaultView(0).Item("InsGrpSlNo")
                                        .Item("AOprtnID") = dvHdr_Cart.Table.DefaultView(0).Item("AOprtnID")
                                        .Item("DTXTAOprtnID") = dvHdr_Cart.Table.DefaultView(0).Item("DTXTAOprtnID")
                                        .Item("DLTXTTrnProduct") = dvHdr_Cart.Table.DefaultView(0).Item("DLTXTTrnProduct")
                                        .Item("DLTXTTrnACNo") = dvHdr_Cart.Table.DefaultView(0).Item("DLTXTTrnACNo")
                                        .Item("DLTXTTrnBranchName") = dvHdr_Cart.Table.DefaultView(0).Item("DLTXTTrnBranchName")
                                        .Item("IsIDH") = dvHdr_Cart.Table.DefaultView(0).Item("IsIDH")
                                        .Item("GrdRecStatus") = dvHdr_Cart.Table.DefaultView(0).Item("GrdRecStatus")
                                        .Item("TokenNo") = dvHdr_Cart.Table.DefaultView(0).Item("TokenNo")
                                        .Item("NoOfShr") = dvHdr_Cart.Table.DefaultView(0).Item("NoOfShr")
                                        .Item("ShrAmt") = dvHdr_Cart.Table.DefaultView(0).Item("ShrAmt")
                                        .Item("ShareAmount") = dvHdr_Cart.Table.DefaultView(0).Item("ShareAmount")
                                        .Item("CertNo") = dvHdr_Cart.Table.DefaultView(0).Item("CertNo")
                                        .Item("DistFrom") = dvHdr_Cart.Table.DefaultView(0).Item("DistFrom")
                                        .Item("DistTo") = dvHdr_Cart.Table.DefaultView(0).Item("DistTo")
                                        .Item("ShrSusTxnID") = dvHdr_Cart.Table.DefaultView(0).Item("ShrSusTxnID")
                                        .Item("SusTxnAmt") = dvHdr_Cart.Table.DefaultView(0).Item("SusTxnAmt")
                                        .Item("BusnsDate") = dvHdr_Cart.Table.DefaultView(0).Item("BusnsDate")


                                        ' HdrUnqID numbers rows by transaction. It repeats the
                                        ' previous row's value while TxnID stays the same and
                                        ' increments when TxnID changes, so TxnIDs T1, T1, T2 give
                                        ' 1, 1, 2.
                                        If IntHdrSlno = 0 Then
                                            .Item("HdrUnqID") = intCount
                                        Else
                                            If dvHdr_Cart.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(IntHdrSlno - 1)("TxnID") Then
                                                .Item("HdrUnqID") = dsResult.Tables(0).Rows(IntHdrSlno - 1)("HdrUnqID")
                                            Else
                                                intCount = intCount + 1
                                                .Item("HdrUnqID") = intCount
                                            End If
                                        End If

                                        .Item("TxnID") = dvHdr_Cart.Table.DefaultView(0).Item("TxnID")
                                        .Item("FASTxnID") = dvHdr_Cart.Table.DefaultView(0).Item("FASTxnID")
                                        .Item("BRSID") = ""

                                        .Item("CyID") = dvHdr_Cart.Table.DefaultView(0).Item("CyID")
                                        .Item("TmpVch") = dvHdr_Cart.Table.DefaultView(0).Item("TmpVch")
                                        .Item("OprID") = dvHdr_Cart.Table.DefaultView(0).Item("OprID")
                                        .Item("Purpose") = ""


                                        ' TxnAmount accumulates the group total, and each line
                                        ' amount goes into the column named by its GLHeadName.
                                        ' Lines of 100 under head Principal and 20 under Interest
                                        ' give Principal 100, Interest 20 and TxnAmount 120. A
                                        ' GLHeadName that has no column from FnInitResultDS
                                        ' throws.
                                        For inti = 0 To dvHdr_Cart.Table.DefaultView.Count - 1
                                            dTot = dTot + CDbl(dvHdr_Cart.Table.DefaultView(inti).Item("TxnAmt"))
                                            .Item("TxnAmount") = dTot
                                            .Item(dvHdr_Cart.Table.DefaultView(inti).Item("GLHeadName")) = dvHdr_Cart.Table.DefaultView(inti).Item("TxnAmt")
                                        Next
                                    End With
                                    dTot = 0
                                    IntHdrSlno = IntHdrSlno + 1

                                    ' Approve and reject flags are read for every group, so the
                                    ' last group's values remain.
                                    Strapprove = dvHdr_Cart.Table.DefaultView(0)("Approve")
                                    StrReject = dvHdr_Cart.Table.DefaultView(0)("Reject")
                                    ' Appropriation amounts are rebuilt for each group from that
                                    ' group's lines.
                                    FnFetchAppropDetEdit(dvHdr_Cart)

                                Next

                                strTxnDet = objTdll.FnXMLInAttrFrmt(dsResult)
                            Else
                                strTxnDet = "0"
                                Strapprove = "N"
                                StrReject = "N"
                            End If
                        Else
                            If strOperation = "M" Then
                                strTxnDet = "2"
                                Strapprove = "Y"
                                StrReject = "N"
                            ElseIf strOperation = "V" Then
                                strTxnDet = "3"
                                Strapprove = "Y"
                                StrReject = "N"
                            End If
                        End If



                    Else
                        If strOperation = "M" Then
                            strTxnDet = "2"
                            Strapprove = "Y"
                            StrReject = "N"
                        ElseIf strOperation = "V" Then
                            strTxnDet = "3"
                            Strapprove = "Y"
                            StrReject = "N"
                        End If
                    End If
                Else
                    strTxnDet = "0"
                    Strapprove = "N"
                    StrReject = "N"
                End If


                Return strTxnDet

            Catch ex As Exception

                Throw
            End Try
        End Function


        ''' <summary>
        ''' Rebuilds dsResult with one ITEMDET table. Its columns are the header and account fields,
        ''' TxnAmount, one string column per GL head configured for the current operation, then the
        ''' transaction, share, approval and suspense fields. The GL head columns make the grid's
        ''' shape depend on stroprID, which must be set before the call. A GL head name that repeats
        ''' another column name makes Add throw.
        ''' </summary>
        Private Function FnInitResultDS()
            Try
                Dim strResult(2) As String
                dsResult = New DataSet
                dsResult.Tables.Add("ITEMDET")
                Dim CmnCol As DataColumnCollection = dsResult.Tables(0).Columns
                dsHdrDet = New DataSet

                strResult = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)

                dsHdrDet = objTdll.FnXMLToDS(strResult(1), "")
                With CmnCol
                    .Add("HeadName", System.Type.GetType("System.String"))
                    .Add("BrID", System.Type.GetType("System.String"))
                    .Add("PrdID", System.Type.GetType("System.String"))
                    .Add("AcctID", System.Type.GetType("System.String"))
                    .Add("TxnAmount", System.Type.GetType("System.String"))
                    Dim intCntr As Integer
                    For intCntr = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                        .Add(dsHdrDet.Tables(0).Rows(intCntr).Item("GLHeadName"), System.Type.GetType("System.String"))
                    Next
                    .Add("TxnBranch", System.Type.GetType("System.String"))
                    .Add("CVNo", System.Type.GetType("System.String"))
                    .Add("TokenNo", System.Type.GetType("System.Int32"))
                    .Add("TxnProduct", System.Type.GetType("System.String"))
                    .Add("TxnACNo", System.Type.GetType("System.String"))
                    .Add("TxnJVNo", System.Type.GetType("System.String"))
                    .Add("TxnChqNo", System.Type.GetType("System.String"))
                    .Add("TxnChqDt", System.Type.GetType("System.String"))
                    .Add("TxnDraweeBnk", System.Type.GetType("System.String"))
                    .Add("TxnDraweeBrn", System.Type.GetType("System.String"))
                    .Add("TxnInFavour", System.Type.GetType("System.String"))
                    .Add("GLType", System.Type.GetType("System.String"))
                    .Add("GLHead", System.Type.GetType("System.String"))
                    .Add("ValueDt", System.Type.GetType("System.String"))
                    .Add("AvailDt", System.Type.GetType("System.String"))
                    .Add("Narration", System.Type.GetType("System.String"))
                    .Add("Option", System.Type.GetType("System.String"))
                    .Add("PKID", System.Type.GetType("System.Int32"))
                    .Add("IDHID", System.Type.GetType("System.String"))
                    .Add("AutoCr", System.Type.GetType("System.String"))
                    .Add("GLHeadGrp", System.Type.GetType("System.String"))
                    .Add("VchType", System.Type.GetType("System.String"))
                    .Add("InsGrpSlNo", System.Type.GetType("System.Int32"))
                    .Add("HdrUnqID", System.Type.GetType("System.String"))
                    .Add("CyID", System.Type.GetType("System.String"))
                    .Add("AOprtnID", System.Type.GetType("System.String"))
                    .Add("DTXTAOprtnID", System.Type.GetType("System.String"))
                    .Add("DLTXTTrnProduct", System.Type.GetType("System.String"))
                    .Add("DLTXTTrnACNo", System.Type.GetType("System.String"))
                    .Add("DLTXTTrnBranchName", System.Type.GetType("System.String"))
                    .Add("IsIDH", System.Type.GetType("System.String"))
                    .Add("GrdRecStatus", System.Type.GetType("System.String"))
                    .Add("TmpVch", System.Type.GetType("System.String"))
                    .Add("TxnID", System.Type.GetType("System.String"))
                    .Add("NoOfShr", System.Type.GetType("System.String"))
                    .Add("ShrAmt", System.Type.GetType("System.String"))
                    .Add("ShareAmount", System.Type.GetType("System.String"))
                    .Add("CertNo", System.Type.GetType("System.String"))
                    .Add("DistFrom", System.Type.GetType("System.String"))
                    .Add("DistTo", System.Type.GetType("System.String"))
                    .Add("FASTxnID", System.Type.GetType("System.String"))
                    .Add("BRSID", System.Type.GetType("System.String"))
                    .Add("Approve", System.Type.GetType("System.String"))
                    .Add("Reject", System.Type.GetType("System.String"))
                    .Add("ExpiryDt", System.Type.GetType("System.String"))
                    .Add("RepayStDt", System.Type.GetType("System.String"))
                    .Add("LnAmt", System.Type.GetType("System.String"))
                    .Add("OprID", System.Type.GetType("System.String"))
                    .Add("BusnDt", System.Type.GetType("System.String"))
                    .Add("Purpose", System.Type.GetType("System.String"))
                    .Add("InsGrpID", System.Type.GetType("System.String"))
                    .Add("RepayAmt", System.Type.GetType("System.String"))

                    .Add("ShrSusTxnID", System.Type.GetType("System.String"))
                    .Add("SusTxnAmt", System.Type.GetType("System.String"))
                    .Add("BusnsDate", System.Type.GetType("System.String"))

                End With
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Approves a pending entry in one transaction; FnChkApprvTXN must answer "-1" before
        ''' FnApproveTXN runs. Result "1" completes the entry: it is posted, written to history and
        ''' removed from the unauthorised queue, the share reversal is updated, and a parent
        ''' screen's pending record is removed too. Results "2" to "5" only pick a message and count
        ''' as success. The transaction commits unless the result ends as "0".
        ''' </summary>
        Private Function FnApproveTransDet(ByVal StrXML As String, ByVal AllowOverride As Boolean)
            Try
                Dim StrRetVal(2) As String
                Dim StrRetvalApp(2) As String
                Dim strApprvalRes(4) As String
                Dim strCrdb(2) As String
                Dim dsOut, dsVchList, dsControl, dsGLHd As DataSet
                Dim argval As Boolean = True
                Dim X_Ds, Y_Ds As DataSet
                strMsgID = ""
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                StrRetVal(0) = "-1"
                If StrRetVal(0) = "-1" Then
                    StrRetVal = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                    If StrRetVal(0) = "-1" Then
                        StrRetVal = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl())
                        If StrRetVal(0) = "1" Then
                            ObjILP.ScrXmlCaption = ScrXmlCaption
                            ' Element 1 of the result is the instrument group. Element 2 is a
                            ' count that, when not "0", fills the P042 message.
                            strApprvalRes = ObjILP.FnApproveInstLdgrEntry(strUniqueID, StrXML, "CUS", "", AllowOverride, 0)
                            If strApprvalRes(0) = "-1" Then
                                IntInsGrp = strApprvalRes(1)
                                stroprID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID")

                                If argval = True Then
                                    StrRetVal = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                                    If StrRetVal(0) = "-1" Then
                                        StrRetVal = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl)
                                    End If
                                    If strMnuId <> "CM54" And strMnuId <> "CM55" And strMnuId <> "CM56" Then
                                        If dsCus.Tables("TBLCONTROL").Columns.Contains("ShrSusTxnID") Then
                                            ShrSusTxnID = dsCus.Tables("TBLCONTROL").Rows(0)("ShrSusTxnID")
                                        End If
                                        If dsCus.Tables("TBLCONTROL").Columns.Contains("BusnsDate") Then
                                            BusnsDate = dsCus.Tables("TBLCONTROL").Rows(0)("BusnsDate")
                                            BusnsDate = CDate(BusnsDate).ToString("dd/MM/yyyy")
                                        End If
                                        StrBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                                        strPrdID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                                        InsGrpID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID")
                                        objDalTxn.FnShr_UpdateIsRvrsl(strUniqueID, StrBrID, strPrdID, strOperation, ShrSusTxnID, BusnsDate)
                                    End If
                                    strMsgs = ""
                                    If strApprvalRes(2) <> "0" Then
                                        strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strApprvalRes(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                                    End If
                                    strMsgID = "P003"
                                    StrRetVal(0) = "-1"
                                    If _ParentMnuId <> "" Then
                                        FnDelParentFrmUnAuth()
                                    End If

                                Else
                                    StrRetVal(0) = "0"
                                End If

                            Else
                                StrRetVal(0) = "0"
                                StrErrMsg = strApprvalRes(1)
                            End If

                        ElseIf StrRetVal(0) = "2" Then
                            strMsgID = "P003"
                            StrRetVal(0) = "-1"
                        ElseIf StrRetVal(0) = "3" Then
                            strMsgID = "P007"
                            StrRetVal(0) = "-1"
                        ElseIf StrRetVal(0) = "4" Then
                            strMsgID = "P010"
                            StrRetVal(0) = "-1"
                        ElseIf StrRetVal(0) = "5" Then
                            strMsgID = "P008"
                            StrRetVal(0) = "-1"
                        End If
                    Else
                        StrRetVal(0) = "0"
                    End If
                    ' For results "2" to "5" the posting result is still unset (Nothing, which
                    ' differs from "-1"), so the history record is written here. After a full
                    ' approval it was already written above, and this step is skipped.
                    If StrRetVal(0) = "-1" And strApprvalRes(0) <> "-1" Then
                        StrRetVal = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)

                    End If
                Else
                    StrErrMsg = StrRetVal(1)
                    StrRetVal(0) = "0"
                End If

                If StrRetVal(0) <> "0" Then
                    StrRetvalApp(0) = "-1"
                    objTxn.FuncCommitTransaction(strUniqueID)
                Else
                    If dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = 0 Then
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = 1
                    End If
                    StrRetvalApp(0) = "0"
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If

                If strMsgID <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                    If strMsgs <> "" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                    End If

                End If
                StrRetvalApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return StrRetvalApp
            Catch ex As Exception
                ' Catch always rolls back, since the transaction is opened at the start of the
                ' method.
                objTxn.FuncRollbackTransaction(strUniqueID)
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Central loader run by the save, delete, fetch and event paths. It reparses the XML into
        ''' a new dataset returned through DS, sets TBLCONTROL TxnSrc to "M" and rewrites strXML
        ''' through its ByRef argument. It then fills the state fields from the environment and the
        ''' header row. Callers rely on it for strOperation, strUniqueID, IntInsGrp, strBsnsXML and
        ''' strIDHFetch.
        ''' </summary>
        Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                DS = New DataSet
                dsHdrDet = New DataSet
                objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
                DS.Tables("TBLCONTROL").Rows(0)("TxnSrc") = "M"
                strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)

                With objBnkSysGen
                    strOprBrID = .FnRtnEntColValue(Coln, "evBrId")
                    strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                    strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                    strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                    strScrID = .FnRtnEntColValue(Coln, "evScrId")
                    strLogDt = .FnRtnEntColValue(Coln, "evLogDt")   'System date of the Client System,
                    strCyID = .FnRtnEntColValue(Coln, "evBrCyId")
                    strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                    strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
                    strLogDate = .FnRtnEntColValue(Coln, "evDateTime")

                End With
                strBsnsXML = DS.Tables("TBLCONTROL").Rows(0)("BOXML")
                strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
                ' Key value joined with "|" in the order of strScrKeyVal. For example, OprID O1,
                ' branch B1, product P1 and account A1 give "O1|B1|P1|A1|" followed by the
                ' business date.
                strScrMnVal = DS.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID") + "|" + DS.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID") + "|" + DS.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") + "|" + DS.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID") + "|" + strBusnDt
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                stroprID = DS.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID")
                ' The unique ID is menu, user and date-time concatenated. It is the first argument
                ' of every connection, transaction and DAL call, so all of them within one request
                ' share it.
                strUniqueID = strMnuId + strUserID + strLogDate
                ' InsGrpID is converted to Integer here; an empty value throws.
                IntInsGrp = DS.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID")
                StrtblNm = "CUS_tShrInstLdgrHdr"
                strIDHFetch = DS.Tables("TBLCONTROL").Rows(0)("CHKForIDH")
                strJVNo = ""

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Routes confirm tags: "NC" and "GC" insert, "MC" updates, "A" approves and "R" rejects.
        ''' Any other tag returns an array of Nothing.
        ''' </summary>
        Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
            Dim StrRetVal(2) As String
            Dim StrErr_RetVal(2) As String

            If StrErr_RetVal(0) <> "0" Then
                If strOperation = "NC" Or strOperation = "GC" Then
                    StrRetVal = FnInsertTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "MC" Then
                    StrRetVal = FnUpdateTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "A" Then
                    StrRetVal = FnApproveTransDet(XMLStr, AllowOverride)
                ElseIf strOperation = "R" Then
                    StrRetVal = FnReject(XMLStr, AllowOverride)
                End If
            Else
                StrRetVal(0) = "0"
                StrRetVal(1) = XMLStr
            End If

            Return StrRetVal
        End Function

        ''' <summary>
        ''' Saves the screen as a draft in its own transaction. A blank HDU_PK_ID inserts a draft
        ''' keyed by the screen key value; otherwise the draft with that ID is updated. "0" from the
        ''' draft layer rolls back with P026, and any other result commits with P005.
        ''' </summary>
        Private Function FnSetDraft(ByVal strXml As String) As String()
            Try
                Dim StrRetVal(2) As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                If dsCus.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                    StrRetVal = objDraft.FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, "", strXml, strUserID, strLogDt)
                Else

                    StrRetVal = objDraft.FnUpdateDraft(strUniqueID, dsCus.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), "", strXml, strUserID, strLogDt)
                End If
                If StrRetVal(0) = "0" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    StrRetVal(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objTdll.FNReadResource("P026", strLang, "MSG"), "")
                    StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Else
                    objTxn.FuncCommitTransaction(strUniqueID)
                    StrRetVal(0) = "-1"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
                    StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                End If
                objTxn.FuncCloseConnection(strUniqueID)
                Return StrRetVal
            Catch ex As Exception
                ' Catch rolls back and closes only when the transaction flag is set; on the normal
                ' path the connection is closed before return.
                If strTxnFlg = "Y" Then
                    objTxn.FuncRollbackTransaction(strUniqueID)
                    objTxn.FuncCloseConnection(strUniqueID)
                End If
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Rejects a pending entry in one transaction. The unauthorised record is rejected, then
        ''' the ledger entry, then the history record is written, each step only if the one before
        ''' returned "-1". Outside menus CM54, CM55 and CM56, the share reversal flag is updated
        ''' whatever the outcome, inside the same transaction. Success adds P004 and commits;
        ''' anything else adds E001 and rolls back.
        ''' </summary>
        Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim StrRetVal(2) As String
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                StrRetVal = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())
                If StrRetVal(0) = "-1" Then
                    StrRetVal = objDalTxn.Fn_CUS_sInstLdgr_RJT(strUniqueID, strOprBrID, IntInsGrp, strBusnDt, AllowOverride)
                    If StrRetVal(0) = "-1" Then
                        StrRetVal = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                    End If
                End If

                If strMnuId <> "CM54" And strMnuId <> "CM55" And strMnuId <> "CM56" Then
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("ShrSusTxnID") Then
                        ShrSusTxnID = dsCus.Tables("TBLCONTROL").Rows(0)("ShrSusTxnID")
                    End If
                    If dsCus.Tables("TBLCONTROL").Columns.Contains("BusnsDate") Then
                        BusnsDate = dsCus.Tables("TBLCONTROL").Rows(0)("BusnsDate")
                        BusnsDate = CDate(BusnsDate).ToString("dd/MM/yyyy")
                    End If
                    StrBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                    strPrdID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                    InsGrpID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID")
                    objDalTxn.FnShr_UpdateIsRvrsl(strUniqueID, StrBrID, strPrdID, strOperation, ShrSusTxnID, BusnsDate)

                End If

                If StrRetVal(0) = "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                    objTxn.FuncCommitTransaction(strUniqueID)
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                    objTxn.FuncRollbackTransaction(strUniqueID)
                End If
                StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return StrRetVal
            Catch ex As Exception
                objTxn.FuncRollbackTransaction(strUniqueID)
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Reads a stored entry: "V", "M" and "H" go through FnFetchForEdit, and "G" and "U"
        ''' through FnFetchForHDU. Except in draft and history modes, the approve and reject flags
        ''' left by FnGetTxnDetForEdit are then passed to FnReturnRecStatusTxn with the approval
        ''' XML.
        ''' </summary>
        Private Function FnSelect(ByVal strXML As String) As String()
            Dim StrRetVal(2) As String
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)

                Select Case strOperation
                    Case "V", "M", "H"
                        StrRetVal = FnFetchForEdit()
                    Case "G", "U"
                        StrRetVal = FnFetchForHDU(strXML)
                End Select

                If strOperation <> "G" And strOperation <> "H" Then
                    objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl, ColnEntVar, Strapprove, StrReject)
                End If

                Return StrRetVal
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Loads an entry for the unauthorised ("U") or draft ("G") screens. For "U", the
        ''' operation, group and account keys come from the unauthorised record and the key records,
        ''' and the grid XML from FnGetTxnDetForEdit goes into BOXML. For "G", the draft XML is
        ''' unescaped and single values are read from it by tag name. Any result other than "-1"
        ''' adds V017.
        ''' </summary>
        Private Function FnFetchForHDU(ByVal strXml As String) As String()
            Dim StrRetVal() As String
            Dim hdrcnt As Integer
            Try
                Dim strVchNo, strCrntBrID As String
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                strTxnFlg = "Y"
                StrRetVal = New String(2) {}
                dsApproval = New DataSet
                dsCus = New DataSet
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
                Select Case strOperation
                    Case "U"
                        Dim DsChk, newDs As DataSet
                        Dim objUnauth As WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                        Dim dvhd, drdv As DataView
                        StrRetVal = objDalTxn.Func_CUS_sSelUNAuthorisedRec(strUniqueID, strPKID)
                        dsApproval = objTdll.FnXMLToDS(StrRetVal(1), "")
                        DsChk = dsApproval
                        ' The unauthorised record's first row supplies InsGrpID and OprID before
                        ' the detailed record is read.
                        If Not DsChk.Tables(0).Rows.Count = 0 Then
                            dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = DsChk.Tables(0).Rows(0)("InsGrpID")
                            dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID") = DsChk.Tables(0).Rows(0)("OprID")
                        End If
                        DsChk = Nothing
                        objUnauth = objApprval
                        StrRetVal = objUnauth.FnGETUnAuthTXN(strUniqueID, strPKID)
                        objUnauth = Nothing
                        dsApproval = New DataSet
                        dsApproval = objTdll.FnXMLToDS(StrRetVal(1), "")
                        newDs = dsApproval
                        If Not newDs.Tables(0).Rows.Count = 0 Then
                            strOprBrID = strOprBrID

                            stroprID = newDs.Tables(0).Rows(0)("OprtnID")
                            IntInsGrp = newDs.Tables(0).Rows(0)("InsGrpID")
                            ' The business date is rewritten as day-month-year with dashes. It
                            ' stays in that form for the key lookup, the grid fetch and any
                            ' approval XML built later in the request.
                            strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                            strMnuId = strMnuId

                            StrRetVal = objDalTxn.Func_CUS_sSelHdrCntForInsGrpID(strUniqueID, IntInsGrp, strBusnDt, strOprBrID)
                            ' The header count stays 0 when the DAL returns an empty string.
                            If StrRetVal(1) <> "" Then
                                hdrcnt = StrRetVal(1)
                            End If
                            Dim dsKeysTmp As New DataSet
                            Dim strTmpVar As String
                            strTmpVar = dsApproval.Tables(0).Rows(0)("BusnDt")
                            StrRetVal = objDalTxn.FnGetKeyRecs(strUniqueID, stroprID, IntInsGrp, strBusnDt)
                            If StrRetVal(0) <> "0" Then
                                dsKeysTmp = objTdll.FnXMLToDS(StrRetVal(1), "")
                                dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID") = dsKeysTmp.Tables(0).Rows(0)("BrId")
                                dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = dsKeysTmp.Tables(0).Rows(0)("PrdID")
                                dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID") = dsKeysTmp.Tables(0).Rows(0)("AcctID")
                                dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CyID") = strCyID

                                dsCus.Tables("TBLCONTROL").Rows(0)("HdrCnt") = hdrcnt
                                ''fetching total gl used in control for pk_ID combination.
                                Dim strRetValTxn As String = FnGetTxnDetForEdit()
                                ' Only real grid XML counts as success; "", "0", "2" and "3" are
                                ' status results and end as "0".
                                If strRetValTxn <> "" And strRetValTxn <> "0" And strRetValTxn <> "2" And strRetValTxn <> "3" Then
                                    dsCus.Tables("TBLCONTROL").Rows(0)("BOXML") = strRetValTxn
                                    StrRetVal(0) = "-1"
                                Else
                                    StrRetVal(0) = "0"
                                End If

                                Dim IsRetVal_IsCus(2) As String
                                Dim strCusID As String
                                Dim strAcctBrID As String
                                strAcctID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID")
                                strAcctBrID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID")
                                strPrdID = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID")
                                IsRetVal_IsCus = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strAcctBrID, strPrdID, strAcctID)
                                If IsRetVal_IsCus(0) = "-1" Then
                                    dsCus.Tables("TBLCONTROL").Rows(0)("CusID") = IsRetVal_IsCus(1)
                                End If
                            End If
                        End If
                        newDs = Nothing
                    Case "G"
                        StrRetVal = objDraft.FnGetDraft(strUniqueID, strPKID)

                        ' Two passes undo the escaping. The first turns "&lt;" and "&gt;" back
                        ' into angle brackets. It leaves "&amp;lt;" untouched, since that text
                        ' does not contain "&lt;", so the second pass turns "&amp;lt;" and
                        ' "&amp;gt;" into "<" and ">".
                        StrRetVal(1) = StrRetVal(1).Replace("&lt;", "<") : StrRetVal(1) = StrRetVal(1).Replace("&gt;", ">")
                        StrRetVal(1) = StrRetVal(1).Replace("&amp;gt;", ">") : StrRetVal(1) = StrRetVal(1).Replace("&amp;lt;", "<")

                        ' GetTagValue returns the first matching element's inner XML, or "" when
                        ' the tag is absent.
                        dsCus.Tables("TBLCONTROL").Rows(0)("BOXML") = GetTagValue(StrRetVal(1), "BOXML")
                        dsCus.Tables("TBLCONTROL").Rows(0)("HdrCnt") = GetTagValue(StrRetVal(1), "HdrCnt")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID") = GetTagValue(StrRetVal(1), "OprID")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("BrID") = GetTagValue(StrRetVal(1), "BrID")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DBrID") = GetTagValue(StrRetVal(1), "DBrID")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("PrdID") = GetTagValue(StrRetVal(1), "PrdID")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("AcctID") = GetTagValue(StrRetVal(1), "AcctID")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("DAcctID") = GetTagValue(StrRetVal(1), "DAcctID")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("InsGrpID") = GetTagValue(StrRetVal(1), "InsGrpID")
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("CyID") = strCyID
                        dsCus.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                End Select

                If StrRetVal(0) <> "-1" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTdll.FNReadResource("V017", strLang, "MSG"), "")
                End If
                StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return StrRetVal


            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function

        ''' <summary>
        ''' Reads a saved entry for modify, history or view. Status codes from FnGetTxnDetForEdit
        ''' become messages: "2" gives V038, "3" gives P019, and "0" gives V002 naming the InsGrpID
        ''' field. Otherwise the header count, operation ID, grid XML (in BOXML) and mode are
        ''' written to the screen.
        ''' </summary>
        Private Function FnFetchForEdit() As String()
            Dim StrRetVal() As String
            Dim hdrcnt As Integer
            Dim strMsgTxt As String

            Try
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                strTxnFlg = "Y" 'Rollback Flag
                StrRetVal = New String(2) {}
                If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                    Dim strRetValTxn As String
                    strRetValTxn = FnGetTxnDetForEdit()
                    If strRetValTxn <> "0" And strRetValTxn <> "2" And strRetValTxn <> "3" Then
                        StrRetVal = objDalTxn.Func_CUS_sSelHdrCntForInsGrpID(strUniqueID, IntInsGrp, strBusnDt, strOprBrID)
                        If StrRetVal(1) <> "" Then
                            hdrcnt = StrRetVal(1)
                        End If
                        dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID") = stroprID
                        dsCus.Tables("TBLCONTROL").Rows(0)("HdrCnt") = hdrcnt

                        ''Formating the Date
                        strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")

                        dsCus.Tables("TBLCONTROL").Rows(0)("BOXML") = strRetValTxn
                        dsCus.Tables("TBLCONTROL").Rows(0)("OprtnMode") = strOperation
                        StrRetVal(0) = "-1"
                    Else
                        If (strRetValTxn = "2") Then
                            StrRetVal(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"), "")
                        ElseIf strRetValTxn = "3" Then
                            StrRetVal(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                        Else
                            StrRetVal(0) = "0"
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, "InsGrpID")
                            strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                            strMsgTxt = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strMsgTxt, "")

                        End If
                    End If

                End If

                StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                Return StrRetVal
            Catch ex As Exception
                Throw
            Finally
                objTxn.FuncCloseConnection(strUniqueID)
            End Try
        End Function
        ''' <summary>
        ''' Builds the one-row HeaderDetail XML that the approval framework uses to identify the
        ''' transaction: menu as ScrID, operation ID, operating branch, current IntInsGrp, business
        ''' date, log date and user. IntInsGrp is read at call time, so the same method gives
        ''' different XML before and after posting changes the group.
        ''' </summary>
        Private Function FnRtnXMLForApprvl() As String
            Try
                Dim StrRetVal(2) As String
                Dim drTmp As DataRow
                dsApproval = New DataSet

                With dsApproval
                    .DataSetName = "DETAIL"
                    .Tables.Add("Table")
                    Dim CmnCol As DataColumnCollection = .Tables(0).Columns
                    .Tables(0).TableName = "HeaderDetail"

                End With

                With dsApproval.Tables(0).Columns
                    .Add("ScrID", System.Type.GetType("System.String"))
                    .Add("OprtnID", System.Type.GetType("System.String"))
                    .Add("SetlmntID", System.Type.GetType("System.String"))
                    .Add("BrID", System.Type.GetType("System.String"))
                    .Add("UIMapID", System.Type.GetType("System.String"))
                    .Add("InsGrpID", System.Type.GetType("System.Int32"))
                    .Add("BusnDt", System.Type.GetType("System.String"))
                    .Add("TxnSrc", System.Type.GetType("System.String"))
                    .Add("CrtdDt", System.Type.GetType("System.String"))
                    .Add("CrtdBy", System.Type.GetType("System.String"))
                End With

                drTmp = dsApproval.Tables(0).NewRow()
                dsApproval.Tables(0).Rows.Add(drTmp)

                ' The name in effect when the dataset is serialised is NewDataSet, replacing
                ' DETAIL set above.
                dsApproval.DataSetName = "NewDataSet"
                With dsApproval.Tables(0).Rows(0)
                    .Item("ScrID") = strMnuId
                    .Item("OprtnID") = dsCus.Tables("CUS_tShrInstLdgrHdr").Rows(0)("OprID")
                    .Item("SetlmntID") = ""

                    .Item("BrID") = strOprBrID
                    .Item("UIMapID") = ""
                    .Item("InsGrpID") = IntInsGrp
                    .Item("BusnDt") = strBusnDt
                    .Item("TxnSrc") = "LOAN"
                    .Item("CrtdDt") = strLogDt
                    .Item("CrtdBy") = strUserID
                End With

                Return objTdll.FnDSToXML(dsApproval)

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Parses Str with no resolver and returns the inner XML of the first element named TagName
        ''' in document order, so nested markup comes back as text. For example,
        ''' "&lt;a&gt;&lt;BOXML&gt;&lt;x/&gt;&lt;/BOXML&gt;&lt;/a&gt;" with "BOXML" gives
        ''' "&lt;x/&gt;". A missing tag gives "", and malformed XML throws.
        ''' </summary>
        Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
            Dim xmlDoc As XmlDocument = New XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(Str)
            Dim xnList As XmlNodeList = xmlDoc.GetElementsByTagName(TagName)
            If xnList.Count > 0 Then
                Return xnList(0).InnerXml
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Adds charges to an appropriation dataset. It fetches the charges for the menu,
        ''' operation, the group's settlement GL head and account, and applies each charge row
        ''' through FnAppendAdjChrgs, which changes DsAppr itself. TBLCONTROL ActualApp is rewritten
        ''' after each charge. An empty charge string leaves DsChrgs without tables, and nothing
        ''' changes.
        ''' </summary>
        Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String
            Try
                Dim DsChrgs, DsTemp As New DataSet
                Dim StrChrg As String
                Dim IntCnt As Integer
                StrChrg = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Dview.Table.DefaultView(0)("SetGLHeadID"), _
                Dview.Table.DefaultView(0)("BrID"), Dview.Table.DefaultView(0)("PrdID"), Dview.Table.DefaultView(0)("AcctID"), strBusnDt)
                If StrChrg <> "" Then
                    DsChrgs = objTdll.FnXMLToDS(StrChrg, "")
                End If
                If DsChrgs.Tables.Count > 0 Then
                    If DsChrgs.Tables(0).Rows.Count > 0 Then
                        For IntCnt = 0 To DsChrgs.Tables(0).Rows.Count - 1
                            DsTemp = FnAppendAdjChrgs(StrUnqID, DsChrgs, IntCnt, Dview.Table.DefaultView(0)("PrdID"), DsAppr)
                            dsCus.Tables("TBLCONTROL").Rows(0)("ActualApp") = objTdll.FnDSToXML(DsTemp)
                        Next
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Applies one charge to the appropriation rows, with the amount computed by FnChrgRoutine
        ''' from the charge row's product charge, amount and period. A row is updated only when its
        ''' option type matches the charge's and no row in the table has the same account, branch
        ''' and product with OverDueAmt equal to the charge amount and the charge's option type. The
        ''' charge is added to OverDueAmt, PendAmt, CurrDueAmt and CurrPendingAmt, and OptnAmt is
        ''' set to 0. A charge of 25 on a row with 100, 100, 40 and 40 gives 125, 125, 65 and 65.
        ''' </summary>
        Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrChrgPrdID As String, ByRef DsAppr As DataSet) As DataSet
            Try
                Dim DsChrg1 As DataSet = New DataSet()
                Dim DsResult, DsApp1 As New DataSet
                Dim i As Integer
                Dim dv As DataView
                Dim Exp As String
                ''Below code Is To Calculate the  Slab wise Chrg
                DsChrg1 = ObjChrgCal.FnChrgRoutine(StrUnqID, StrChrgPrdID, DsChrg.Tables(0).Rows(intChrg)("PrdChrgID"), _
                DsChrg.Tables(0).Rows(intChrg)("Amt"), DsChrg.Tables(0).Rows(intChrg)("Yrs"), _
                DsChrg.Tables(0).Rows(intChrg)("Mnths"), DsChrg.Tables(0).Rows(intChrg)("Days"), DsChrg.Tables(0).Rows(intChrg)("CalcDays"))


                ' DsApp1 refers to the same DataSet as DsAppr, so the changes land in the caller's
                ' dataset and the return value is that same object.
                DsApp1 = DsAppr

                For i = 0 To DsApp1.Tables(0).Rows.Count - 1
                    dv = New DataView(DsApp1.Tables(0))

                    Exp = "AcctID='" & DsApp1.Tables(0).Rows(i)("AcctID") & "' and " & "BrID='" & DsApp1.Tables(0).Rows(i)("BrID") & _
                         "' And PrdID='" & DsApp1.Tables(0).Rows(i)("PrdID") & "' AND OverDueAmt='" & CDbl(DsChrg1.Tables(0).Rows(0)("ChrgAmt")) & _
                         "' AND OptnTypeID='" & DsChrg1.Tables(0).Rows(0)("OptnTypeID") & "'"
                    ' The filter is applied to the table's DefaultView, and the count checked is
                    ' that view's.
                    dv.Table.DefaultView.RowFilter = Exp
                    If dv.Table.DefaultView.Count = 0 Then

                        If DsChrg1.Tables(0).Rows(0)("OptnTypeID") = DsApp1.Tables(0).Rows(i)("OptnTypeID") Then
                            DsApp1.Tables(0).Rows(i)("OptnAmt") = 0
                            DsApp1.Tables(0).Rows(i)("OverDueAmt") = CDbl(DsApp1.Tables(0).Rows(i)("OverDueAmt")) + CDbl(DsChrg1.Tables(0).Rows(0)("ChrgAmt"))
                            DsApp1.Tables(0).Rows(i)("PendAmt") = CDbl(DsApp1.Tables(0).Rows(i)("PendAmt")) + CDbl(DsChrg1.Tables(0).Rows(0)("ChrgAmt"))
                            DsApp1.Tables(0).Rows(i)("CurrDueAmt") = CDbl(DsApp1.Tables(0).Rows(i)("CurrDueAmt")) + CDbl(DsChrg1.Tables(0).Rows(0)("ChrgAmt"))
                            DsApp1.Tables(0).Rows(i)("CurrPendingAmt") = CDbl(DsApp1.Tables(0).Rows(i)("CurrPendingAmt")) + CDbl(DsChrg1.Tables(0).Rows(0)("ChrgAmt"))
                        End If
                    End If
                Next

                Return DsApp1

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Looks up the distinctive-number range for a share count. It returns the dataset, or
        ''' Nothing when the lookup does not return "-1" or returns no tables. The method opens the
        ''' connection itself; FnCallFrmUIEvent closes it after the event.
        ''' </summary>
        Public Function FnGetDistinctValues(ByVal Noofshares As String, ByVal strMnuId As String) As DataSet
            Try
                Dim dsState As DataSet
                Dim strRetVal As String()
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)
                strRetVal = objDalTxn.FnSHARES_GetDistinctvalues(strUniqueID, "Dist", Noofshares, strMnuId, strOperation)
                If strRetVal(0) = "-1" Then
                    dsState = objTdll.FnXMLToDS(strRetVal(1), "")
                    If dsState.Tables.Count <= 0 Then
                        strRetVal(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "ERROR", objTdll.FNReadResource("V017", strLang, "MSG"), "")
                        Exit Function
                    Else
                        Return dsState
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Working copies of TBLCONTROL ActualApp and PendingApp, shared by the appropriation
        ''' methods, which write them back to TBLCONTROL.
        ''' </summary>
        Dim strActualApp As String
        Dim strPendingApp As String
        ''' <summary>
        ''' Share bookkeeping values filled from dsCus just before the share DAL calls; BusnsDate
        ''' holds the suspense date as day/month/year text and CurVal the certificate number.
        ''' </summary>
        Dim BusnsDate, CurVal, Noofshares, strMsgs, StrBrID, ShrSusTxnID, strScrID, InsGrpID As String
        Dim objDalTxn As CUS.DAL.DAL_CusInstLdgr = New CUS.DAL.DAL_CusInstLdgr()

        Dim tempds As DataSet = New DataSet()
        Dim strCertRetVal() As String
        Dim strDistID As String
        Dim objXMLMsg As clsXMLMessage = New clsXMLMessage()
        Dim objTdll As StrManip = New StrManip()
        Dim objBnkSysGen As WELNONOGEN.clsWELNONOGEN = New WELNONOGEN.clsWELNONOGEN()
        Dim objBnkSys As clsWELNONO = New clsWELNONO()
        Dim objDraft As DAL_Draft = New DAL_Draft()
        Dim objVchEntry As clsDAL_VoucherEntry = New clsDAL_VoucherEntry()
        Dim objBsnscmp As New clsBusnsOprtnComp
        Dim objseq As New DAComCon_SeqCreator()
        ''' <summary>
        ''' Connection and transaction helper, addressed in every call by strUniqueID.
        ''' </summary>
        Dim objTxn As DAComCon = New DAComCon()
        Dim objBL As CUS.BL.BL_CusInstLdgr = New CUS.BL.BL_CusInstLdgr()
        Dim objBLCom As New clsBLBusnValidation
        Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config()
        Dim ObjIntCalc As clsIRC_IntRoutine = New clsIRC_IntRoutine
        Dim objDmdChrg As New clsDmdChrgCalc
        Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Posting component; its ScrXmlCaption is set before each post so its messages use this
        ''' screen's captions.
        ''' </summary>
        Dim ObjILP As New clsInstLdgrPosting
        Dim ObjApprptn As New DALAppropriation.clsDALAppropriation
        Dim ObjBRVal As New ClsBRValidation
        Dim ObjDalBusnValdn As New clsDALBusnValidation
        Dim objBusnOptn As New clsTTBusnsOptions
        Dim ObjChrgCal As New clsDmdChrgCalc


        Public Property ParentScrId() As String
            Get
                ParentScrId = _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property

        Dim _ParentScrId As String
        ''' <summary>
        ''' Set by FnGetParentDetls. A non-empty value makes FnInitPage pull the operation from the
        ''' parent on screen CS19, and makes a full approval remove the parent's pending record.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                ParentMnuId = _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property

        Dim _ParentMnuId As String
        ''' <summary>
        ''' Parent screen XML, stored by FnGetParentDetls and read by FnGetParentXmlInDS.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                ParentXML = _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property

        Dim _ParentXML As String

        ''' <summary>
        ''' Report helpers used only by Fnprint: objReports supplies the ordered parameter list, and
        ''' objViewReport produces the report location.
        ''' </summary>
        Dim objReports As New DAL_Report()
        Dim objViewReport As New WELNONO.OM_Reports.Report()

    End Class

End Namespace
