' Serves a share dividend screen that records payments as instrument-group ledger entries. Public
' entry points take the screen's XML message, unpack it into the dsCus DataSet and the ColnEntVar
' environment collection, act on it, and pack both back into XML together with the messages
' gathered in StrErrMsg. FnAsgnXMLToStrVar loads the shared fields that most later steps read:
' operation tag, branch, user, business date, instrument group and strUniqueID. The entry points
' therefore call it, or parse the XML themselves, before anything else runs. FnSetToDB routes
' confirm, draft, reject and print tags; FnFetchFrmDB routes new-entry setup and the view, modify,
' history, unauthorised and draft fetches; FnCallFrmUIEvent reacts to control events. Database
' work runs on an objTxn connection keyed by strUniqueID, and results come back as string arrays
' whose first item is "-1" on success or "0" on failure and whose second item is the updated
' screen XML.
Imports System.Xml
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.CUS.DAL
Imports WELNONO.FAS
Imports WELNONO.DAL_Reports
Imports WELNONO.OM_Reports
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW
Imports WELNONO.BRValidation
Imports WELNONO.DALAppropriation
Imports WELNONO.CUS.BL

Namespace OM_CustInfo
Public Class OM_DivPayLdgr
    ''' <summary>
    ''' hi-IN culture used by FnGetTxnDetForEdit when it turns the cheque, value and availability
    ''' dates it reads back into strings for the grid.
    ''' </summary>
    Dim cul As New System.Globalization.CultureInfo("hi-IN", True)
    Dim StrRtn(2) As String
    ''' <summary>
    ''' dsCus holds the parsed screen tables: the INT_tInstLdgrHdr header, TBLCONTROL, TBLCONTROLDEF
    ''' and TBLOMTASK. Nearly every method reads or writes row 0 of these tables and then serialises
    ''' them back together with ColnEntVar, so a method that replaces dsCus discards whatever an
    ''' earlier step had written into it.
    ''' </summary>
    Dim dsGLHd, dsDum, dsCus, dsApproval, dsHdrUnqDet, dsResult, dsHdrDet As DataSet, ColnEntVar() As Collection
    Dim colParam, colparamName As Collection
    ''' <summary>
    ''' strOperation holds the request's evOprtnTag and drives the routing: N sets up a new entry;
    ''' V, U, M, H and G fetch; NC, MC, GC, A and R confirm; NF and GF save drafts; VR rejects; and
    ''' P prints. stroprID is the operation ID that the lookups are keyed on.
    ''' </summary>
    Dim strOperation, strMnuId, strVchType, strTxnID, strFASTxnID, strGLHeadXML, stroprID As String
    Dim strScrChangXML, strMode, strCrtdBy, strCrtdDt As String
    Dim strFASID() As String
    Dim objDalTxn As New CUS.DAL.DAL_DivPayLdgr
    Dim objXMLMsg As New clsXMLMessage
    Dim objTdll As New StrManip
    Dim objBnkSysGen As New WELNONOGEN.clsWELNONOGEN
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objDraft As New DAL_Draft
    Dim objVchEntry As New FAS.clsDAL_VoucherEntry
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' objTxn owns the connections and transactions, which are keyed by strUniqueID. Every open,
    ''' begin, commit, rollback and close in this class goes through it, so strUniqueID must be set
    ''' before the first of these calls.
    ''' </summary>
    Dim objTxn As New DAComCon
    Dim objBL As New BL_CusInstLdgr
    Dim objBLCom As New clsBLBusnValidation


    Dim objBConfg As New CBS_Config
    Dim ObjIntCalc As New clsIRC_IntRoutine
    Dim objDmdChrg As New clsDmdChrgCalc
    Dim objApprval As New TTUnAuthorized
    Dim ObjILP As New clsInstLdgrPosting
    Dim ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation
    Dim ObjBRVal As New WELNONO.BRValidation.ClsBRValidation
    Dim ObjDalBusnValdn As New clsDALBusnValidation
    Dim objBusnOptn As New clsTTBusnsOptions
    ''' <summary>
    ''' Business date taken from evBusnsDt. FnFetchForHDU and FnFetchForEdit rewrite it in
    ''' dd-MM-yyyy form, and it keeps that form for any later call made on the same instance.
    ''' </summary>
    Dim strBusnDt, strVchEntry As String
    Dim strCyID, strVchNo As String

    ''' <summary>
    ''' These loop counters are fields, not locals. FnAppendValidationMsgs and the grid loop in
    ''' FnGetTxnDetForEdit both drive inti, so calling one of them inside a loop that runs on inti
    ''' would move that loop's counter.
    ''' </summary>
    Dim inti, intj As Integer
    Dim ObjChrgCal As New clsDmdChrgCalc
    ''' <summary>
    ''' strBsnsXML is a copy of TBLCONTROL.BOXML, the grid of ledger lines. When it is empty, the
    ''' save and print paths skip all database work and only build a reply.
    ''' </summary>
    Dim strBsnsXML, strPrdID, strAcctNo As String
    ''' <summary>
    ''' Instrument group number of the entry. It is first read from the header's InsGrpID, is then
    ''' replaced by the number that the ledger insert, update or approval returns, and is finally
    ''' sent in the approval XML and in the history writes.
    ''' </summary>
    Dim IntInsGrp As Integer
    ''' <summary>
    ''' strIDHFetch copies TBLCONTROL.CHKForIDH. A value of "Y" turns a new-entry fetch into a
    ''' modify fetch, makes FnUpdateTransDet insert rather than update, and stops FnInsertTransDet
    ''' from resetting the group to 0.
    ''' </summary>
    Dim strAcctID, strOprBrID, strScrMnVal, strScrKeyVal, strIDHFetch, strPKID, strsetlmntID, strHdrPK, strJVNo As String
    Dim XMLSchema As String
    Dim _ScrXmlCaption As String
    Dim ObjAutoRen As New clsAutoRenewal
    Dim StrErrMsg As String
    ''' <summary>
    ''' strUniqueID is the menu ID, the user ID and the request date-time joined together, and it
    ''' keys the objTxn connection. strTxnFlg is "Y" while a transaction is open, so the Catch
    ''' blocks roll back only then. Strapprove and StrReject are set by FnGetTxnDetForEdit and read
    ''' by FnSelect.
    ''' </summary>
    Dim strResult() As String, strUserID, strLogDt, strUniqueID, strConn, strLinkID, strScrID, strMsgID, strLang, strLogDate, strTxnFlg, strSendToEdit, strAppTag, strDelXml, strPendingApp, strActualApp, strMsgs, StrtblNm, StrFldNm, StrMsgParam, strerrmsg1, Strapprove, StrReject, OprtnType, StrRptCode As String
    Dim _ParentMnuId, _ParentScrId, _ParentXML As String
    Dim objReports As New DAL_Report
    Dim objViewReport As New Report

    ''' <summary>
    ''' Parent-screen key values, set by FnGetParentDetls and FnGrabOprIdFrmPrnt and then read by
    ''' FnDelParentFrmUnAuth. strPrntScrMVal has the form branch|account.
    ''' </summary>
    Private strParentMnuId, StrPrntCusId, StrPrntBrID, StrPrntPrdId, StrPrntAcctID, strPrntScrMVal As String

#Region "CHG"
    'Parent Xml Property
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
    ''' XML of the parent screen's record. FnGetParentDetls fills it from the unauthorised queue,
    ''' and FnGetParentXmlInDS parses it when FnGrabOprIdFrmPrnt needs the parent's share account.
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
    ''' Caption XML used to word validation messages; FnFetchForEdit also reads the InsGrpID caption
    ''' from it.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    'XML Schema Property
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Produces the print URL for the entry. It re-parses the request, runs the rule validation,
    ''' picks a report code from the Option values of the first one or two BOXML grid rows, fills
    ''' each report parameter, and stores the URL from ViewReport in TBLCONTROLDEF.URL. The reply is
    ''' "-1" with the screen XML, or "0" with a V002, V245 or rule-validation message.
    ''' </summary>
    Private Function Fnprint(ByVal strXML As String, ByVal AllowOverride As Boolean)

        Try
            Dim strRefPrintRecs(3), strResult(2) As String
            Dim strRptids() As String
            Dim Url As String = ""
            Dim dsPrint As New DataSet
            Dim dsDraftRep As New DataSet
            Dim dsReports As New DataSet
            Dim dsApprDet As New DataSet
            Dim strBOXML As String
            Dim StrRtn(2) As String
            Dim dsTemp As New DataSet
            Dim dsBoXML As New DataSet
            StrRtn(0) = "-1"
            ' Re-parses the request into dsCus. strBsnsXML was set earlier by FnAsgnXMLToStrVar,
            ' and when it is empty this method prints nothing and falls through to the reply with
            ' its status still "-1".
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
            If strBsnsXML <> "" Then
                dsTemp = objTdll.FnXMLToDS(strBsnsXML)
                ' Element-format copy of BOXML. On the VCH_DIV path it is the value given to
                ' report parameters of section X.
                Dim strDrftBOXML = objTdll.FnXMLInEltFrmt(dsTemp)
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                ' Row 0 of the BOXML grid decides strBOXML. It takes the row's SB value when
                ' AutoCr is "Y" and AOprtnID is "320", and 0 otherwise. The DEPDISP_IBT path later
                ' writes this value into OSAmt.
                If dsCus.Tables("TBLCONTROL").Rows(0).Item("BOXML") <> "" Then
                    dsBoXML = objTdll.FnXMLToDS(dsCus.Tables("TBLCONTROL").Rows(0).Item("BOXML"))
                End If
                If dsBoXML.Tables(0).Rows(0).Item("AutoCr") = "Y" And dsBoXML.Tables(0).Rows(0).Item("AOprtnID") = "320" Then
                    strBOXML = dsBoXML.Tables(0).Rows(0).Item("SB")

                Else
                    strBOXML = 0
                End If
                strRefPrintRecs(0) = "-1"

                ScrXmlCaption = ScrXmlCaption
                Dim StrExtdBRXML As String
                ' The screen XML, its values still escaped, is wrapped in a MAINTAG root so
                ' FnBrValidation gets a single root element.
                StrExtdBRXML = strXML
                StrExtdBRXML = "<MAINTAG>" + StrExtdBRXML + "</MAINTAG>"
                StrRtn = ObjBRVal.FnBrValidation(strMnuId, StrExtdBRXML, strOperation, strUniqueID, strLang, AllowOverride, ScrXmlCaption, strLogDt, strUserID)
                ' Only a passing rule validation ("-1") goes on to choose a report. On any other
                ' reply, the validation text in StrRtn(1) becomes the message.
                If StrRtn(0) = "-1" Then
                    If dsBoXML.Tables.Count > 0 Then
                        ' Stroption2 stays Nothing when the grid has a single row. VB compares
                        ' Nothing as an empty string, so a lone TTFR, TCHK or TDFT row satisfies
                        ' the fourth test below and selects VCH_DIV.
                        Dim strOption1 As String = dsBoXML.Tables(0).Rows(0).Item("Option")
                        Dim Stroption2 As String
                        If dsBoXML.Tables(0).Rows.Count > 1 Then
                            Stroption2 = dsBoXML.Tables(0).Rows(1).Item("Option")
                        End If
                        If UCase(strOption1) = "TTFR" And UCase(Stroption2) = "TTFR" Then
                            StrRptCode = "VCH_DIV"
                        ElseIf UCase(strOption1) = "TTFR" And UCase(Stroption2) = "TCHK" Then
                            StrRptCode = "VCH_DIV"
                        ElseIf UCase(strOption1) = "TTFR" And UCase(Stroption2) = "TDFT" Then
                            StrRptCode = "VCH_DIV"
                        ElseIf UCase(strOption1) = "TTFR" And UCase(Stroption2) <> "TCSH" Or UCase(strOption1) = "TCHK" And UCase(Stroption2) <> "TCSH" Or UCase(strOption1) = "TDFT" And UCase(Stroption2) <> "TCSH" Then
                            StrRptCode = "VCH_DIV"
                        Else
                            ' A first option of BTFR, BDFT or BCHK also selects VCH_DIV. Every
                            ' other combination, such as TCSH first or TTFR followed by TCSH,
                            ' takes the DEPDISP_IBT path, which builds its own XML parameter and
                            ' returns from inside this block.
                            If UCase(strOption1) = "BTFR" Or UCase(strOption1) = "BDFT" Or UCase(strOption1) = "BCHK" Then
                                StrRptCode = "VCH_DIV"
                            Else
                                StrRptCode = "DEPDISP_IBT"
                                ' The parameter list for DEPDISP_IBT is fetched before the
                                ' appropriation XML is built. Its status then decides whether the
                                ' report is produced on this path or whether control drops to the
                                ' general report block below.
                                StrRtn = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)
                                ' The ActualApp appropriation XML is loaded, and a one-row table
                                ' holding the header's business date, instrument group and
                                ' operation is added beside it. Together they form the XML that
                                ' report parameters of section X receive on this path.
                                If dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp") <> "" Then
                                    dsDraftRep = objTdll.FnXMLToDS(dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp"))
                                End If

                                Dim strBsnsDt, strifgrpID, stroprID As String
                                strBsnsDt = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt")
                                strifgrpID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID")
                                stroprID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")
                                Dim Testdt As New DataTable
                                Testdt.Columns.Add(New DataColumn("BusnsDate"))
                                Testdt.Columns.Add(New DataColumn("InsGrpID"))
                                Testdt.Columns.Add(New DataColumn("OprID"))

                                Dim drcuresult As DataRow
                                drcuresult = Testdt.NewRow()
                                drcuresult("BusnsDate") = strBsnsDt
                                drcuresult("InsGrpID") = strifgrpID
                                drcuresult("OprID") = stroprID


                                Testdt.Rows.Add(drcuresult)
                                dsDraftRep.Tables.Add(Testdt)
                                Dim strDrftValue As String
                                strDrftValue = strDrftBOXML
                                Dim strDrBOXML As String
                                strDrBOXML = objTdll.FnDSToXML(dsDraftRep)
                                strDrBOXML = objTdll.FnXMLInEltFrmt(dsDraftRep)
                                ' These replacements turn escaped angle brackets, including
                                ' double-escaped ones, back into markup. Nested XML stored as text
                                ' therefore becomes real elements before it is parsed into
                                ' dsApprDet and the ApprRec table is looked up.
                                strDrBOXML = strDrBOXML.Replace("&lt;", "<")
                                strDrBOXML = strDrBOXML.Replace("&gt;", ">")
                                strDrBOXML = strDrBOXML.Replace("&amp;gt;", ">")
                                strDrBOXML = strDrBOXML.Replace("&amp;lt;", "<")

                                dsApprDet = objTdll.FnXMLToDS(strDrBOXML)

                                ' When the first appropriation row is the MI head, its OSAmt is
                                ' replaced by strBOXML, which is the SB value or 0 chosen from the
                                ' BOXML grid above.
                                If dsApprDet.Tables("ApprRec").Rows(0).Item("GLHeadName") = "MI" Then
                                    dsApprDet.Tables("ApprRec").Rows(0).Item("OSAmt") = strBOXML
                                End If

                                strDrBOXML = objTdll.FnDSToXML(dsApprDet)
                                If StrRtn(0) = "-1" Then


                                    dsReports = objTdll.FnXMLToDS(StrRtn(1))

                                    ' Each parameter row becomes "name=value", with the source
                                    ' chosen by ParamSection. D reads row 0 of a dsCus table
                                    ' through FnGetFldValues, H reads the environment collection,
                                    ' X takes the appropriation XML, and V takes ParamValue. Any
                                    ' other section leaves the bare name. For example, name BrID
                                    ' with section D, table INT_tInstLdgrHdr and field BrID gives
                                    ' "BrID=" followed by the header's branch.
                                    ReDim strRptids(dsReports.Tables(0).Rows.Count - 1)
                                    Dim strtype(dsReports.Tables(0).Rows.Count - 1), strTableName(dsReports.Tables(0).Rows.Count - 1), strfieldname(dsReports.Tables(0).Rows.Count - 1) As String
                                    For intCount As Integer = 0 To dsReports.Tables(0).Rows.Count - 1
                                        strRptids(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParameterName")
                                        strTableName(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParamTblName")
                                        strfieldname(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParameterField")
                                        strtype(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParamSection")
                                        If strtype(intCount) = "D" Then 'Read value from DataSet
                                            strRptids(intCount) += "=" + FnGetFldValues(dsCus, strTableName(intCount), strfieldname(intCount))

                                        ElseIf strtype(intCount) = "H" Then 'Read Colln value from Header Section
                                            strRptids(intCount) += "=" + objBnkSysGen.FnRtnEntColValue(ColnEntVar, strfieldname(intCount))

                                        ElseIf strtype(intCount) = "X" Then  'Read Value from XML
                                            strRptids(intCount) += "=" + strDrBOXML

                                        ElseIf strtype(intCount) = "V" Then  'Read Value directly
                                            strRptids(intCount) += "=" + dsReports.Tables(0).Rows(intCount).Item("ParamValue")

                                        End If
                                    Next
                                    ' The connection is released before the report URL is
                                    ' generated. The Finally block closes it again on exit.
                                    objTxn.FuncCloseConnection(strUniqueID)
                                    'Generate Script
                                    Url = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strRptids, Nothing, Nothing)
                                    StrRtn(0) = "-1"
                                    ' The URL is stored in TBLCONTROLDEF rather than returned on
                                    ' its own, so the caller reads it from the screen XML in
                                    ' StrRtn(1).
                                    dsCus.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = Url



                                    StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

                                    Return StrRtn
                                End If
                            End If
                        End If
                    End If

                    ' The VCH_DIV selections and a failed DEPDISP_IBT parameter fetch both arrive
                    ' here. On this path, parameters of section X receive the element-format BOXML
                    ' instead of the appropriation XML.
                    If StrRptCode <> "DEPDISP" Then
                        StrRtn = objReports.FnGetParamByOrder(strUniqueID, StrRptCode)

                        If StrRtn(0) = "-1" Then

                            dsReports = objTdll.FnXMLToDS(StrRtn(1))

                            ReDim strRptids(dsReports.Tables(0).Rows.Count - 1)
                            Dim strtype(dsReports.Tables(0).Rows.Count - 1), strTableName(dsReports.Tables(0).Rows.Count - 1), strfieldname(dsReports.Tables(0).Rows.Count - 1) As String
                            For intCount As Integer = 0 To dsReports.Tables(0).Rows.Count - 1
                                strRptids(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParameterName")
                                strTableName(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParamTblName")
                                strfieldname(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParameterField")
                                strtype(intCount) = dsReports.Tables(0).Rows(intCount).Item("ParamSection")
                                If strtype(intCount) = "D" Then 'Read value from DataSet
                                    strRptids(intCount) += "=" + FnGetFldValues(dsCus, strTableName(intCount), strfieldname(intCount))

                                ElseIf strtype(intCount) = "H" Then 'Read Colln value from Header Section
                                    strRptids(intCount) += "=" + objBnkSysGen.FnRtnEntColValue(ColnEntVar, strfieldname(intCount))

                                ElseIf strtype(intCount) = "X" Then  'Read Value from XML
                                    strRptids(intCount) += "=" + strDrftBOXML

                                ElseIf strtype(intCount) = "V" Then  'Read Value directly
                                    strRptids(intCount) += "=" + dsReports.Tables(0).Rows(intCount).Item("ParamValue")

                                End If
                            Next
                            objTxn.FuncCloseConnection(strUniqueID)
                            'Generate Script
                            Url = objViewReport.ViewReport(strUniqueID, StrRptCode, strUserID, strRptids, Nothing, Nothing)
                            StrRtn(0) = "-1"
                            dsCus.Tables("TBLCONTROLDEF").Rows(0).Item("URL") = Url

                            StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                        Else
                            ' V002 is reported when the report's parameter list cannot be read;
                            ' V245 in the Else branch is reported when the code equals DEPDISP.
                            StrRtn(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "Validation", objTdll.FNReadResource("V002", strLang, "MSG"), "")
                            StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                        End If
                    Else
                        StrRtn(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V245", "Validation", objTdll.FNReadResource("V245", strLang, "MSG"), "")
                        StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                    End If

                Else
                    StrRtn(0) = "0"
                    StrErrMsg = StrRtn(1)

                End If
            End If
            ' Reached when BOXML is empty or the rule validation failed. Whatever has been
            ' collected in StrErrMsg is folded into the reply.
            StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            Return StrRtn
        Catch ex As Exception
            Throw
        Finally
            ' Runs on every exit, including the early return from the DEPDISP_IBT path, so the
            ' connection is always closed.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Returns the FieldName value of row 0 in the table called TableName. A value that is blank or
    ''' only whitespace is returned as the text "Null", which the report receives as-is. When no
    ''' table has that name, the loop ends and the function returns Nothing.
    ''' </summary>
    Public Function FnGetFldValues(ByVal Ds As DataSet, ByVal TableName As String, ByVal FieldName As String) As String
        Try

            Dim strObjValue As Object
            Dim intLoopTables As Integer
            For intLoopTables = 0 To Ds.Tables.Count - 1

                If Ds.Tables(intLoopTables).TableName = TableName Then

                    strObjValue = Ds.Tables(intLoopTables).Rows(0).Item(FieldName)
                    If Len(Trim(CStr(strObjValue))) = 0 Then
                        strObjValue = "Null"
                    End If
                    Return CStr(strObjValue)
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the appropriation rows for the account being paid into TBLCONTROL.ActualApp. If
    ''' ActualApp already holds rows for this account, product and branch, it is left unchanged. If
    ''' it holds rows for other accounts only, the new rows are spliced in. If it is empty,
    ''' FnGetODAmt's result becomes ActualApp. The return is "-1" on success, or the single value of
    ''' a one-column result, which FnCallFrmUIEvent treats as a message code.
    ''' </summary>
    Private Function FnFetchAppropDet() As String
        Try

            Dim ds, dsDum As New DataSet
            Dim dvSelect As DataView

            strPendingApp = dsCus.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp")
            ' A BRSPrdID of "66" selects operation "53" and any other product selects "61".
            ' FnSelOprtnType then converts that ID into the operation type that FnGetODAmt needs.
            If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") = "66" Then
                stroprID = "53"
            Else
                stroprID = "61"
            End If

            OprtnType = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)

            If strActualApp <> "" Then
                dsDum = objTdll.FnXMLToDS(strActualApp)
                dvSelect = New DataView(dsDum.Tables(0))
                ' The filter is set on the underlying table's DefaultView, reached through
                ' dvSelect.Table, so the count tested next is the number of ActualApp rows
                ' matching this account, product and branch.
                dvSelect.Table.DefaultView.RowFilter = "AcctID='" & dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID") & "' and PrdID='" & dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") & "' and BrID='" & dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                If dvSelect.Table.DefaultView.Count = 0 Then
                    ds = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), stroprID, strBusnDt, strBusnDt, OprtnType)))


                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(ds)
                    Else
                        Dim strDrftBOXML As String
                        Dim strActualBOXML As String
                        strDrftBOXML = objTdll.FnXMLInAttrFrmt(ds)
                        ' Splicing drops the opening Apprptn tag of the new XML and puts the rest
                        ' in place of the old closing tag, so one root holds both sets of rows.
                        ' For example, <Apprptn><A/></Apprptn> plus <Apprptn><B/></Apprptn> gives
                        ' <Apprptn><A/><B/></Apprptn>.
                        strActualBOXML = strDrftBOXML.Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strActualBOXML)

                        dsCus.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                        dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                    End If
                    Return "-1"
                Else
                    Return "-1"
                End If
            Else

                ds = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), stroprID, strBusnDt, strBusnDt, OprtnType)))

                ' A result with exactly one column is read as a code rather than as appropriation
                ' rows. Both TBLCONTROL fields are cleared and that value is returned for the
                ' caller to show.
                If ds.Tables.Count <> 0 Then
                    If ds.Tables(0).Rows.Count <> 0 Then
                        If ds.Tables(0).Columns.Count <> 1 Then
                            strActualApp = objTdll.FnXMLInAttrFrmt(ds)
                            dsCus.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
                            dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp
                            Return "-1"
                        Else
                            dsCus.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = ""
                            dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = ""
                            Return ds.Tables(0).Rows(0)(0)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Edit-time counterpart of FnFetchAppropDet, working from the ledger lines of one serial in
    ''' DView. For V and H it loads the stored appropriation. For other operations it loads the
    ''' current dues, lets Fn_SAM_sFrameChrgs add charges, and takes each ledger amount off the
    ''' matching ApprRec row's pending figures. The result is spliced into or replaces
    ''' TBLCONTROL.ActualApp; the function returns no value.
    ''' </summary>
    Private Function FnFetchAppropDetEdit(ByVal DView As DataView) As String
        Try
            Dim ds, dsDum As New DataSet
            Dim dvSelect As DataView

            strPendingApp = dsCus.Tables("TBLCONTROL").Rows(0).Item("PendingApp")
            strActualApp = dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp")


            If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") = "66" Then
                stroprID = "53"
            Else
                stroprID = "61"
            End If
            OprtnType = objDalTxn.FnSelOprtnType(strUniqueID, stroprID)
            If strActualApp <> "" Then
                dsDum = objTdll.FnXMLToDS(strActualApp)
                dvSelect = New DataView(dsDum.Tables(0))
                dvSelect.Table.DefaultView.RowFilter = "AcctID='" & dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID") & "' and PrdID='" & dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") & "' and BrID='" & dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "'"
                If dvSelect.Table.DefaultView.Count = 0 Then

                    If strOperation = "V" Or strOperation = "H" Then
                        ' For V and H, the product comes from the first ledger line and the group
                        ' from IntInsGrp, so the stored figures are shown without any deduction or
                        ' charge framing.
                        ds = objTdll.FnXMLToDS((ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0).Item("PrdID"), strBusnDt, IntInsGrp)))
                    Else
                        ds = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), stroprID, strBusnDt, strBusnDt, OprtnType)))
                        ' Charges are framed before the deduction loop, so the pending amounts
                        ' that the ledger lines reduce already include them.
                        Fn_SAM_sFrameChrgs(strUniqueID, DView, ds)
                        ' The outer loop walks the ApprRec rows and the inner loop walks the
                        ' ledger lines. A line touches a row only when branch and option type
                        ' match and the row's product and account equal the header's BRSPrdID and
                        ' BRSAcctID.
                        For IntSlNo As Integer = 0 To ds.Tables("ApprRec").Rows.Count - 1
                            For introw As Integer = 0 To DView.Table.DefaultView.Count - 1
                                If ds.Tables("ApprRec").Rows(IntSlNo).Item("BrID") = DView.Table.DefaultView(introw).Item("BrID") And ds.Tables("ApprRec").Rows(IntSlNo).Item("PrdID") = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") And ds.Tables("ApprRec").Rows(IntSlNo).Item("AcctID") = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID") And ds.Tables("ApprRec").Rows(IntSlNo).Item("OptnTypeID") = DView.Table.DefaultView(introw).Item("OptnTypeID") Then
                                    Dim CurrAmount As Double
                                    ' Each ledger line matching branch, product, account and
                                    ' option type takes its amount off the pending figures,
                                    ' previous pending first. For example, TxnAmt 60 against
                                    ' PrevPendingAmt 100 and CurrPendingAmt 80 leaves 40 and 80.
                                    ' An amount above the previous pending sets that figure to
                                    ' zero and the rest goes to the current pending.
                                    CurrAmount = Math.Round(CDbl(DView.Table.DefaultView(introw).Item("TxnAmt")), 2)
                                    ds.Tables("ApprRec").Rows(IntSlNo).Item("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView(introw).Item("TxnAmt")), 2)
                                    If CurrAmount <= ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt") Then
                                        ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt") = Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt")), 2) - CurrAmount
                                        CurrAmount = 0
                                    Else
                                        CurrAmount = Math.Round(CurrAmount - CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt")), 2)
                                        ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt") = 0
                                    End If
                                    ' When the remainder is larger than CurrPendingAmt, that
                                    ' figure is set to 0 and the excess is not kept. For example,
                                    ' TxnAmt 200 against 100 previous and 80 current pending
                                    ' leaves 0 and 0.
                                    If CurrAmount <= ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt") Then
                                        ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt") = Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt")), 2) - CurrAmount
                                        CurrAmount = 0
                                    Else
                                        ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt") = 0
                                    End If

                                End If
                            Next
                            ' PendAmt is recomputed for every ApprRec row, matched or not, as the
                            ' rounded sum of the two pending figures. Left with 40 and 80, a row
                            ' shows PendAmt 120.
                            ds.Tables("ApprRec").Rows(IntSlNo).Item("PendAmt") = Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt")), 2) + Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt")), 2)
                        Next
                    End If

                    If strActualApp = "" Then
                        strActualApp = strActualApp + objTdll.FnXMLInAttrFrmt(ds)
                    Else
                        Dim strDrftBOXML As String
                        Dim strActualBOXML As String
                        strDrftBOXML = objTdll.FnXMLInAttrFrmt(ds)
                        strActualBOXML = strDrftBOXML.Replace("<Apprptn>", "")
                        strActualApp = strActualApp.Replace("</Apprptn>", strActualBOXML)
                    End If
                End If

            Else

                ' With no ActualApp yet, the same load, charge framing and deduction run. The
                ' result, if it has rows, then becomes ActualApp outright.
                If strOperation = "V" Or strOperation = "H" Then
                    ds = objTdll.FnXMLToDS((ObjApprptn.Fn_SAM_sGetODAmt_View(strUniqueID, DView.Table.DefaultView(0).Item("PrdID"), strBusnDt, IntInsGrp)))
                Else
                    ds = objTdll.FnXMLToDS((ObjApprptn.FnGetODAmt(strUniqueID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), stroprID, strBusnDt, strBusnDt, OprtnType)))
                    Fn_SAM_sFrameChrgs(strUniqueID, DView, ds)

                    For IntSlNo As Integer = 0 To ds.Tables("ApprRec").Rows.Count - 1
                        ' Same matching and deduction as in the branch above, applied to the
                        ' freshly loaded rows.
                        For introw As Integer = 0 To DView.Table.DefaultView.Count - 1
                            If ds.Tables("ApprRec").Rows(IntSlNo).Item("BrID") = DView.Table.DefaultView(introw).Item("BrID") And ds.Tables("ApprRec").Rows(IntSlNo).Item("PrdID") = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") And ds.Tables("ApprRec").Rows(IntSlNo).Item("AcctID") = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID") And ds.Tables("ApprRec").Rows(IntSlNo).Item("OptnTypeID") = DView.Table.DefaultView(introw).Item("OptnTypeID") Then
                                Dim CurrAmount As Double
                                CurrAmount = Math.Round(CDbl(DView.Table.DefaultView(introw).Item("TxnAmt")), 2)
                                ds.Tables("ApprRec").Rows(IntSlNo).Item("OptnAmt") = Math.Round(CDbl(DView.Table.DefaultView(introw).Item("TxnAmt")), 2)
                                If CurrAmount <= ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt") Then
                                    ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt") = Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt")), 2) - CurrAmount
                                    CurrAmount = 0
                                Else
                                    CurrAmount = Math.Round(CurrAmount - CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt")), 2)
                                    ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt") = 0
                                End If
                                If CurrAmount <= ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt") Then
                                    ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt") = Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt")), 2) - CurrAmount
                                    CurrAmount = 0
                                Else
                                    ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt") = 0
                                End If
                            End If
                        Next
                        ds.Tables("ApprRec").Rows(IntSlNo).Item("PendAmt") = Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("CurrPendingAmt")), 2) + Math.Round(CDbl(ds.Tables("ApprRec").Rows(IntSlNo).Item("PrevPendingAmt")), 2)
                    Next
                End If
                If ds.Tables.Count <> 0 Then
                    If ds.Tables(0).Rows.Count <> 0 Then
                        strActualApp = objTdll.FnXMLInAttrFrmt(ds)
                    End If
                End If

            End If

            ' Both fields are written back on every path that ends normally. PendingApp is written
            ' back with the value read at the start.
            dsCus.Tables("TBLCONTROL").Rows(0).Item("PendingApp") = strPendingApp
            dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = strActualApp


        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Entry point for fetch requests. It parses the request, loads the shared fields and routes on
    ''' strOperation. N prepares a blank entry once the operation is allowed at the branch; V, U, M,
    ''' H and G go through FnSelect. The reply's first item is "-1" or "0", and the second is the
    ''' screen XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strRes(2) As String
        Try
            dsCus = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
            ' strXml is passed ByRef, so after this call it carries TxnSrc "M". dsCus is also
            ' replaced by the freshly parsed DataSet.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)

            ' A request flagged CHKForIDH "Y" that arrives as new is handled as a modify fetch.
            If strIDHFetch = "Y" And strOperation = "N" Then
                strOperation = "M"
            End If
            Dim strLng As String
            strLng = strOperation
            Select Case strLng

                Case "N"
                    strConn = objBConfg.GetCnStr
                    objTxn.FuncCreateConnection(strUniqueID, strConn)

                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFields")

                    ' Unlike the other lookups in this class, a product other than "66" or "68"
                    ' keeps the header's own OprID here.
                    If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") = "66" Then
                        stroprID = "53"
                    ElseIf dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") = "68" Then
                        stroprID = "61"
                    Else
                        stroprID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")
                    End If

                    ' Fn_SAM_sCHKOperation decides whether this menu may run the operation at the
                    ' operating branch. A reply of "-1" allows it; any other reply adds V031
                    ' against the OprID caption.
                    strResult = ObjDalBusnValdn.Fn_SAM_sCHKOperation(strUniqueID, strMnuId, strOprBrID, stroprID)
                    If strResult(0) = "-1" Then

                        dsDum = New DataSet
                        strResult = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                        If strResult(0) = "-1" Then
                            dsDum = objTdll.FnXMLToDS(strResult(1))
                        End If

                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                        ' dsDum is reset before the lookup, so when the lookup above fails it
                        ' holds no tables.
                        If dsDum.Tables.Count <> 0 Then
                            If dsDum.Tables(0).Rows.Count <> 0 Then

                                ' When the operation's product row is found, the header is seeded
                                ' with product 738, group 1, the operating branch and the
                                ' currency. TBLCONTROL receives the row's ShowApprop as AppropReq,
                                ' together with the operation mode.
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = 738
                                dsCus.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                                dsCus.Tables("TBLCONTROL").Rows(0).Item("OprtnMode") = strOperation
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("ProdID") = 738
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                            End If
                        Else
                            dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                            dsCus.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""

                        End If
                        ' Product "46" also gets the TskBshrCtrl task in the environment's task
                        ' list.
                        If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = "46" Then
                            objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskBshrCtrl|TskEditKeyFields")
                        End If
                        ' Puts a task row in TBLOMTASK that moves focus to TXTAcctID, with every
                        ' flag left empty.
                        FnTaskGroup(dsCus, "TXTAcctID", , , , "", , "TXTAcctID")
                        strRes(0) = "-1"
                    Else
                        strRes(0) = "0"
                        Dim StrErrMsgPassing As String = objXMLMsg.FnGetMsg("V031", strLang, "OprID", StrtblNm, _ScrXmlCaption)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V031", "VALIDATION", StrErrMsgPassing, "")
                    End If
                    objTxn.FuncCloseConnection(strUniqueID)
                    strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                ' For these fetches, any reply other than "0" is normalised to "-1", and
                ' DynTlBrChange is set to "P|Y" in TBLCONTROLDEF.
                Case "V", "U", "M", "H", "G"
                    strRes = FnSelect(strXml)
                    If strRes(0) <> "0" Then
                        dsCus.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "P|Y"
                        strRes(0) = "-1"
                    End If
                    strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

            End Select
            Return strRes
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Entry point for save requests. After loading the shared fields, it routes NC, MC, GC, A and
    ''' R to FnConfirm, NF and GF to FnSetDraft, VR to FnReject and P to Fnprint. Any other tag
    ''' returns an array with no items set.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strResult(2) As String
        Try
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)
            Select Case strOperation

                Case "NC", "MC", "GC", "A", "R"
                    strResult = FnConfirm(strXml, AllowOverride)
                Case "NF", "GF"
                    strScrChangXML = objTdll.FnDSToXML(dsCus)
                    strResult = FnSetDraft(strXml)
                Case "VR"
                    strResult = FnReject(strXml, AllowOverride)

                Case "P"
                    strResult = Fnprint(strXml, AllowOverride)

            End Select
            Return strResult
        Catch ex As Exception

            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the ledger entry of the whole instrument group for the operating branch and business
    ''' date inside one transaction. On "-1" it commits and adds P002. Otherwise it rolls back and
    ''' uses the code returned in FnDeleteInstLdgrEntry's second item as the message.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strResult(2), strResult1(2) As String
        Try
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.dTXNLEVEL_READCOMMITED)
            ' strTxnFlg marks that a transaction was begun, so the Catch block rolls back only in
            ' that case.
            strTxnFlg = "Y"
            strResult = ObjILP.FnDeleteInstLdgrEntry(strUniqueID, strOprBrID, strBusnDt, IntInsGrp, "INT", "Y")
            If strResult(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                strResult1(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "Process", objTdll.FNReadResource("P002", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                strResult1(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strResult(1), "Process", objTdll.FNReadResource(strResult(1), strLang, "MSG"), "")
            End If
            strResult1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            Return strResult1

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
    ''' Returns list data as XML for a drop-down. strUniqueID is built here from the parsed
    ''' collection, because FnAsgnXMLToStrVar is not called on this path.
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
            ' colParam and colparamName are matched by position, so values and names must be added
            ' in the same order. BSOPR sends the menu, the branch and an empty operation ID; CY
            ' and any other purpose send no parameters.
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
            Return (objTdll.FnDSToXML(dsCus))
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses ParentXML into a DataSet with XmlReadMode.Auto, which infers the table layout when
    ''' the XML carries no schema. Any parse error is passed on to the caller.
    ''' </summary>
    Private Function FnGetParentXmlInDS() As DataSet
        Dim dsParent As DataSet

        Try
            dsParent = New DataSet
            Dim StrSRdr As New System.IO.StringReader(ParentXML)
            dsParent.ReadXml(StrSRdr, XmlReadMode.Auto)
            Return dsParent
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Removes the parent screen's unauthorised record, keyed by the parent menu ID, the
    ''' branch|account value and the branch. FnGetParentDetls sets those fields, so this must run
    ''' after it.
    ''' </summary>
    Private Function FnDelParentFrmUnAuth()
        Try
            Dim StrRtn(2) As String
            Dim dsCus As New DataSet
            objApprval.FnDeleteUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Copies the operation ID, operation name and instrument group of the parent's share account
    ''' into the header. The account's PrdID and AcctID are taken from CUS_tShrAcctMst in ParentXML.
    ''' The parent XML is parsed before the Try, so a parse error leaves before any connection is
    ''' opened.
    ''' </summary>
    Private Function FnGrabOprIdFrmPrnt(ByRef dsCus As DataSet)
        Dim dsTemp As New DataSet
        Dim strBrID As String
        Dim strCusRes(2) As String
        Dim dsParent As DataSet = FnGetParentXmlInDS()
        Dim strTxnDt As String

        strBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
        StrPrntPrdId = dsParent.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
        StrPrntAcctID = dsParent.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
        strTxnDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

        Try
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strCusRes = objDalTxn.Fn_CUS_sSelOprtnIDFrmPrnt(strUniqueID, strBrID, StrPrntPrdId, StrPrntAcctID, strTxnDt)
            If strCusRes(0) = "-1" Then

                dsTemp = objTdll.FnXMLToDS(strCusRes(1))
                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = dsTemp.Tables("Table").Rows(0).Item("OprtnID")
                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DOprID") = dsTemp.Tables("Table").Rows(0).Item("OprtnName")
                ' A returned group of 0 switches both the environment's operation tag and
                ' strOperation to N, instead of storing the group in the header.
                If dsTemp.Tables("Table").Rows(0).Item("InsGrpID") = 0 Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evOprtnTag", "N")
                    strOperation = "N"
                Else
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = dsTemp.Tables("Table").Rows(0).Item("InsGrpID")
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Prepares the screen when it first opens. It stamps the business date, branch and currency
    ''' from the environment into the header and maps screen CS19 under menu CM20 onto menu CM19.
    ''' When a parent menu was set by the caller, it also copies the parent's operation details. It
    ''' returns "-1" unless an exception is raised.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strResult(2) As String
        Try
            dsCus = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")

            objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrCyId")
            dsCus.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")

            If strScrID = "CS19" And strMnuId = "CM20" Then
                objBnkSysGen.FnChngEntColValues(ColnEntVar, "evMnuId", "CM19")
                strMnuId = "CM19"
            End If

            ' The parent lookup runs only for screen CS19 and only when the caller has set
            ' ParentMnuId beforehand.
            If strScrID = "CS19" And _ParentMnuId <> "" Then
                FnGrabOprIdFrmPrnt(dsCus)
            End If
            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

            Return strResult
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' For screen CS19, finds the parent menu for the product, loads the parent's unauthorised
    ''' record and stamps its menu ID and branch|account key into TBLCONTROL. It then stores the
    ''' result in ParentXML and runs the parent's rule validation on it. Other screens get "-1" at
    ''' once. The array returned is that of the last step that ran, so a failed lookup passes its
    ''' status to FnApproveTransDet.
    ''' </summary>
    Private Function FnGetParentDetls() As String()
        Dim drParent As DataRow
        Dim dtParent As New DataTable

        Dim ReturnXMLString As String
        Dim strResult(2) As String
        Try

            If strScrID = "CS19" Then
                StrPrntBrID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                StrPrntPrdId = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                StrPrntAcctID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                StrPrntCusId = StrPrntAcctID
                ' The parent key joins branch and account with a bar; for example, branch 1 and
                ' account 250 give "1|250".
                strPrntScrMVal = StrPrntBrID & "|" & StrPrntAcctID
                strResult = objDalTxn.Fn_SAM_sGetParentMnuID(strUniqueID, StrPrntPrdId)
                If strResult(0) = "-1" Then
                    strParentMnuId = strResult(1)
                    ParentMnuId = strResult(1)
                    strResult = objApprval.FnFetchFrmUnAuth(strUniqueID, strParentMnuId, strPrntScrMVal, StrPrntBrID)
                    If strResult(0) = "-1" Then
                        Dim dsParentUnAuth As New DataSet
                        dsParentUnAuth = objTdll.FnXMLToDS(strResult(1))
                        ' The unauthorised record holds the parent screen XML as text in the first
                        ' cell of its first row. That text is parsed a second time to reach its
                        ' TBLCONTROL table.
                        ReturnXMLString = dsParentUnAuth.Tables(0).Rows(0).Item(0)
                        dsParentUnAuth = objTdll.FnXMLToDS(ReturnXMLString)
                        dsParentUnAuth.Tables("TBLCONTROL").Rows(0).Item("MnuID") = strParentMnuId
                        dsParentUnAuth.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strPrntScrMVal
                        ReturnXMLString = dsParentUnAuth.GetXml
                        ParentXML = ReturnXMLString

                        strResult = ObjBRVal.FnBrValidation(strParentMnuId, ParentXML, strOperation, strUniqueID, strLang)
                    End If

                End If

            Else
                strResult(0) = "-1"
            End If
            Return strResult
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Handles control events. For TXTBRSAcctID with an account entered, it checks the account's
    ''' status, then loads the appropriation details, the customer ID for the image, the per-share
    ''' amount and the dividend figures for the FromYr to ToYr range. btnHidden only replies; any
    ''' other control only resets focus to TXTBRSAcctID. The reply is "-1" or "0" with the screen
    ''' XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim StrRtn(2), strres(2), StrApop(2) As String
        Dim dsMain, dsDiv, dsdum, dsCusRes, ds As DataSet
        Dim strBrID, strMsg As String
        Try
            dsdum = New DataSet
            ds = New DataSet
            dsCus = New DataSet
            dsCusRes = New DataSet
            dsMain = New DataSet
            dsDiv = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsCus)

            strAcctID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID")
            strPrdID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID")
            strOprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID")
            If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdID") = "66" Then
                stroprID = "53"
            Else
                stroprID = "61"
            End If
            ' For a new entry on product "46", the certificate number and both dividend fields are
            ' zeroed and the TskBshrCtrl task is added.
            If strOperation = "N" Then
                If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = "46" Then
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFields|TskBshrCtrl")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CertNo") = "0"
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DistFrom") = "0"
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DistTo") = "0"
                Else
                    objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "TskEditKeyFields")
                End If
            End If
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)

            If CtrlID = "TXTBRSAcctID" And strAcctID <> "" Then
                StrRtn = objDalTxn.Fn_CUS_sValdAcctStat(strUniqueID, stroprID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdId"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID"), strMnuId, strOprBrID)

                ' Any status other than "0" counts as an acceptable account. A "0" reply carries
                ' rows of ERRORNO, CTRL and VALUE, which the Else branch turns into messages.
                If StrRtn(0) <> "0" Then

                    StrRtn(0) = FnFetchAppropDet()
                    ' A reply from FnFetchAppropDet other than "-1" is a message code. The account
                    ' field is cleared (clear flag "Y"), and the code's resource text is added to
                    ' StrErrMsg.
                    If StrRtn(0) <> "-1" Then
                        FnTaskGroup(dsCus, "TXTBRSAcctID", , , , , "Y", "TXTBRSAcctID")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrRtn(0), "VALIDATION", objTdll.FNReadResource(StrRtn(0), strLang, "MSG"), "")
                        StrRtn(0) = "0"
                    Else
                        Dim strImgRes(2) As String
                        strAcctID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID")
                        strBrID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                        strPrdID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdId")
                        strImgRes = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                        If strImgRes(0) = "-1" Then
                            dsCus.Tables("TBLCONTROL").Rows(0).Item("CusID") = strImgRes(1)
                        End If

                        ' Product "46" fixes the share count at 1. The NoOfShr task takes the
                        ' current last row of TBLOMTASK, and the account focus is written to a
                        ' newly appended row.
                        If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = "46" Then
                            dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("NoOfShr") = 1
                            FnTaskGroup(dsCus, "TTNNoOfShr", "N")
                            FnTaskGroup(dsCus, "TXTBRSAcctID", , , , , , "TXTBRSAcctID", True)
                        Else
                            FnTaskGroup(dsCus, "TXTBRSAcctID", , , , , , "TXTBRSAcctID")
                        End If
                    End If

                    ' These lookups run whether or not the appropriation step succeeded; a status
                    ' "0" it set stays after them, with its message in StrErrMsg.
                    strres = objDalTxn.Fn_CUS_sGetShrAmt(strUniqueID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdId"), strBusnDt)
                    dsMain = objTdll.FnXMLToDS(strres(1))

                    ' FnChkDBNull turns a null share amount into "0". IIf then stores 0 for that
                    ' case and the raw value otherwise, so an amount of 25.00 is stored as it
                    ' came. IIf evaluates both branches, so the raw value is read either way.
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("ShrAmt") = IIf(FnChkDBNull(dsMain.Tables(0).Rows(0).Item("ShareAmount"), "Int32") = "0", 0, dsMain.Tables(0).Rows(0).Item("ShareAmount"))
                    If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = "46" Then
                        dsCus.Tables("TBLCONTROL").Rows(0).Item("ShareAmount") = dsMain.Tables(0).Rows(0).Item("ShareAmount")
                    End If

                    strBrID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                    ' The dividend lookup for the account fills NoOfShr, DistFrom and DistTo from
                    ' NoOfShr, Rate and DivAmt, turning each null into 0. This overwrites the
                    ' share count of 1 set above for product "46".
                    StrApop = objDalTxn.Fn_CUS_sSelDivAmt(strUniqueID, strBrID, strAcctID, strPrdID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("FromYr"), dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("ToYr"))
                    dsDiv = objTdll.FnXMLToDS(StrApop(1))

                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("NoOfShr") = IIf(FnChkDBNull(dsDiv.Tables(0).Rows(0).Item("NoOfShr"), "Int32") = "0", 0, dsDiv.Tables(0).Rows(0).Item("NoOfShr"))
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DistFrom") = IIf(FnChkDBNull(dsDiv.Tables(0).Rows(0).Item("Rate"), "Int32") = "0", 0, dsDiv.Tables(0).Rows(0).Item("Rate"))
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DistTo") = IIf(FnChkDBNull(dsDiv.Tables(0).Rows(0).Item("DivAmt"), "Int32") = "0", 0, dsDiv.Tables(0).Rows(0).Item("DivAmt"))
                    If StrRtn(0) <> "0" Then StrRtn(0) = "-1"

                Else
                    StrRtn(0) = "0"
                    FnTaskGroup(dsCus, "TXTBRSAcctID", , , , , "Y", "TXTBRSAcctID")

                    ' Each validation row adds its resource message, with the row's VALUE appended
                    ' after a space.
                    dsCusRes = objTdll.FnXMLToDS(StrRtn(1))
                    For g As Integer = 0 To dsCusRes.Tables(0).Rows.Count - 1
                        strMsg = objXMLMsg.FnGetMsg(dsCusRes.Tables(0).Rows(g).Item("ERRORNO"), strLang, dsCusRes.Tables(0).Rows(g).Item("CTRL"), StrtblNm, _ScrXmlCaption)
                        strMsg += " " & dsCusRes.Tables(0).Rows(g).Item("VALUE")
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsCusRes.Tables(0).Rows(g).Item("ERRORNO"), "VALIDATION", strMsg, "")
                    Next
                End If
            ElseIf CtrlID = "btnHidden" Then
                StrRtn(0) = "-1"
            Else
                FnTaskGroup(dsCus, "TXTBRSAcctID", , , , , , "TXTBRSAcctID")
                StrRtn(0) = "-1"
            End If
            ' The reply is built before the connection is closed; the Finally block closes it
            ' again on every exit.
            StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

            objTxn.FuncCloseConnection(strUniqueID)
            Return StrRtn
        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Writes one instruction for the client into TBLOMTASK: the control ID, the enable, visible,
    ''' read-only, row-hide and clear flags, and the control to focus. It overwrites the table's
    ''' last row unless IsNewDataRow is True, in which case it appends a row. Omitted flags are
    ''' stored as empty strings.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
                                Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
                                Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim dRowCnt As Integer
            Dim dRwTask As DataRow


            ' dRowCnt is the index of the last row. With two rows it is 1, and IsNewDataRow raises
            ' it to 2 and appends that row. With an empty table it is -1, and only IsNewDataRow
            ' brings it to 0 by adding a row.
            dRowCnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                dRowCnt = dRowCnt + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= dRowCnt Then
                    dRwTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dRwTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("CTLID") = CtlID


            ' An omitted Char parameter is Nothing, which equals ChrW(0), so passing ChrW(0) has
            ' the same effect as leaving the flag out.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("CLEARCTL") = ""
            End If
            ' VB compares Nothing as an empty string, so an empty FocusToCtlID is also stored as
            ' "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(dRowCnt).Item("FOCUSTOCTRL") = ""
            End If

            Exit Function
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves a new entry. With BOXML present, it checks whether approval is needed, resets the
    ''' group, and runs business validation and then rule validation. It then inserts the ledger
    ''' entry inside a transaction and sends it either to history or to the unauthorised queue. A
    ''' successful save commits and adds P020 or P006, plus P023 with the new group number. A
    ''' confirmed draft (GC) is deleted as well.
    ''' </summary>
    Private Function FnInsertTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim strPrdID, strAcctID, strErrFlg As String
        Dim strResult(2), strResult1(2), StrRes(4) As String
        Dim blnContinue As Boolean

        Try
            strErrFlg = "N"
            blnContinue = True
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)

            If strBsnsXML <> "" Then
                Dim StrExtndBRXML As String
                StrExtndBRXML = strXML
                StrExtndBRXML = "<MAINTAG>" + StrExtndBRXML + "</MAINTAG>"
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                'Code Added for Approval
                strResult = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl)
                ' An approval check answering "0" sets strAppTag to "Y". The entry then goes
                ' straight to Func_CUS_sINSInstLdgr_H instead of the unauthorised queue, and the
                ' success message is P020.
                If strResult(0) = "0" Then
                    strAppTag = "Y"
                End If
                StrtblNm = "INT_tInstLdgrHdr"


                ' Unless the record came flagged CHKForIDH, the group is set to 0 before the XML
                ' is rebuilt, so the insert receives 0 and the real group number comes back from
                ' FnInsertInstLdgrEntry.
                If strIDHFetch <> "Y" Then
                    dsCus.Tables(StrtblNm).Rows(0).Item("InsGrpID") = 0
                End If
                strXML = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                ScrXmlCaption = _ScrXmlCaption
                StrFldNm = "AcctID"
                ' Rule validation runs only after business validation returns "-1". A rule failure
                ' returns at once with the rule messages, before any transaction is begun.
                strResult1 = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)
                If strResult1(0) = "-1" Then
                    strResult1 = ObjBRVal.FnBrValidation(strMnuId, StrExtndBRXML, strOperation, strUniqueID, strLang, AllowOverride, _ScrXmlCaption)
                    If strResult1(0) = "0" Then
                        StrErrMsg = strResult1(1)
                        strResult1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
                        objTxn.FuncRollbackTransaction(strUniqueID)
                        objTxn.FuncCloseConnection(strUniqueID)
                        Return strResult1
                    End If
                End If
                ' A business-validation failure skips the insert, and its rows become messages.
                ' strErrFlg "Y" then steers the final block past the rollback and the commit.
                If strResult1(0) <> "0" Then


                    objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.dTXNLEVEL_READCOMMITED)
                    strTxnFlg = "Y"
                    ObjILP.ScrXmlCaption = ScrXmlCaption

                    StrRes = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                    If StrRes(0) = "-1" Then

                        strResult(0) = StrRes(0)
                        StrErrMsg = StrRes(4)
                        ' On success, StrRes(1) carries the new group number and StrRes(4) the
                        ' messages to show. On failure, StrRes(1) carries either an error message
                        ' or "0".
                        IntInsGrp = StrRes(1)
                        strPrdID = dsCus.Tables(StrtblNm).Rows(0).Item("BRSPrdID")
                        strAcctID = dsCus.Tables(StrtblNm).Rows(0).Item("BRSAcctID")
                        strResult1 = objDalTxn.Fn_CUS_sGetAccountDet(strUniqueID, strBsnsXML, strMnuId, strOprBrID, strPrdID, strAcctID, IntInsGrp)
                        If strAppTag = "Y" Then
                            strResult = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                        Else
                            strResult = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If
                    Else
                        strResult(0) = "0"
                        ' A message in StrRes(1) other than "0" replaces StrErrMsg; otherwise the
                        ' generic E001 is added.
                        If StrRes(1) <> "0" Then
                            StrErrMsg = StrRes(1)
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        End If
                    End If
                Else
                    FnAppendValidationMsgs(strResult1(1))
                    strResult(0) = "0"
                    strErrFlg = "Y"
                End If

                ' The draft identified by HDU_PK_ID is deleted whether or not the insert
                ' succeeded. A failed delete adds P027 and marks the error.
                If strOperation = "GC" And blnContinue = True Then

                    strResult1 = objDraft.FnDeleteDraft(strUniqueID, strPKID)
                    If strResult1(0) = "0" Then
                        strResult1(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P027", "ERROR", objTdll.FNReadResource("P027", strLang, "MSG"), "")
                        strErrFlg = "Y"
                    End If
                End If
            Else

                ' With no BOXML nothing is saved, and the reply is "0".
                FnAppendValidationMsgs(strResult1(1))
                strResult(0) = "0"
                strResult(1) = StrErrMsg
                strErrFlg = "Y"
            End If

            ' The commit happens only when the status is "-1". FnAssgnMsgParam places the group
            ' number, such as 57, into P023's text.
            If strResult(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = IntInsGrp
                strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IntInsGrp.ToString, objTdll.FNReadResource("P023", strLang, "MSG"))
                If strAppTag = "Y" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P020", "Process", objTdll.FNReadResource("P020", strLang, "MSG"), "")
                Else
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "Process", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P023", "Process", strMsgs, "")
            ElseIf strResult(0) = "0" And strErrFlg = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            Else
                ' On a validation failure, a group reset to 0 above is shown as 1 in the header.
                If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                strTxnFlg = "N"
            End If
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

            Return strResult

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
    ''' Appends to StrErrMsg a VALIDATION message for each row (ERRORNO, CTRL, VALUE) of the
    ''' business validation result strResultXML.
    ''' </summary>
    Private Sub FnAppendValidationMsgs(ByVal strResultXML As String)
        Dim dsReslt As DataSet = objTdll.FnXMLToDS(strResultXML)
        Dim strMsg As String
        For inti = 0 To dsReslt.Tables(0).Rows.Count - 1
            strMsg = objXMLMsg.FnGetMsg(dsReslt.Tables(0).Rows(inti).Item("ERRORNO"), strLang, dsReslt.Tables(0).Rows(inti).Item("CTRL"), "INT_tInstLdgrHdr", ScrXmlCaption)
            strMsg += " " & dsReslt.Tables(0).Rows(inti).Item("VALUE")
            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, dsReslt.Tables(0).Rows(inti).Item("ERRORNO"), "VALIDATION", strMsg, "")
        Next
    End Sub

    ''' <summary>
    ''' Saves changes to an entry inside one transaction. Business validation runs first, then the
    ''' ledger entry is inserted (CHKForIDH "Y") or updated. On success it writes history when
    ''' strAppTag is "Y", queues an IDH record for approval, commits and adds P001. A failure coded
    ''' "0" rolls back with E001; any other failure rolls back and keeps the returned message.
    ''' </summary>
    Private Function FnUpdateTransDet(ByVal strXML As String, ByVal AllowOverride As Boolean) As String()
        Dim strErrFlg As String
        Dim strResult(2), strResult1(2), StrRes(4), strResult3(2) As String
        Try
            dsHdrUnqDet = New DataSet
            dsHdrDet = New DataSet
            strErrFlg = "N"
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
            If strBsnsXML <> "" Then
                strConn = objBConfg.GetCnStr
                objTxn.FuncCreateConnection(strUniqueID, strConn)

                Dim StrExtndBRXML As String
                StrExtndBRXML = strXML
                StrExtndBRXML = "<MAINTAG>" + StrExtndBRXML + "</MAINTAG>"

                strConn = objBConfg.GetCnStr
                ScrXmlCaption = _ScrXmlCaption
                StrtblNm = "INT_tInstLdgrHdr"
                ' The transaction begins before business validation, so every failure path below
                ' ends in a rollback.
                objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.dTXNLEVEL_READCOMMITED)
                strTxnFlg = "Y"

                strResult1 = ObjDalBusnValdn.Fn_SAM_sBusnsValdn(strUniqueID, strBsnsXML, strMnuId, strOprBrID)

                If strResult1(0) = "-1" Then

                    ObjILP.ScrXmlCaption = ScrXmlCaption
                    ' An IDH record has no ledger entry yet, so it is inserted even though the
                    ' operation is a modify.
                    If strIDHFetch = "Y" Then
                        StrRes = ObjILP.FnInsertInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                    Else
                        StrRes = ObjILP.FnUpdateInstLdgrEntry(strUniqueID, strXML, "INT", "", AllowOverride, 0)
                    End If

                    If StrRes(0) = "-1" Then

                        StrErrMsg = StrRes(4)
                        IntInsGrp = StrRes(1)
                        strResult(0) = "-1"

                        If strAppTag = "Y" Then
                            strResult1 = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                        End If
                        ' For an IDH record, the entry is also placed in the unauthorised queue,
                        ' and that call's status decides the commit.
                        If strIDHFetch = "Y" And strResult(0) = "-1" Then
                            strResult = objApprval.FnInsertUnauthTxn(strUniqueID, FnRtnXMLForApprvl())
                        End If

                    Else

                        ' StrRes(0) and StrRes(1) both "0" means a failure with no message of its
                        ' own, which gets E001 below. A message in StrRes(1) replaces StrErrMsg
                        ' and is kept.
                        If StrRes(0) = "0" And StrRes(1) = "0" Then
                            strResult(0) = "0"
                        Else
                            If StrRes(0) = "0" Then
                                StrErrMsg = StrRes(1)
                                strErrFlg = "Y"
                                strResult(0) = StrRes(0)
                            End If
                        End If

                    End If

                Else
                    ' Validation rows become messages in StrErrMsg. The status stays unset, which
                    ' leads to the rollback branch.
                    FnAppendValidationMsgs(strResult1(1))
                    strResult3(0) = "0"
                    strResult3(1) = StrErrMsg
                    strErrFlg = "Y"
                End If
            End If
            If strResult(0) = "-1" Then
                strTxnFlg = "N"
                objTxn.FuncCommitTransaction(strUniqueID)
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", strLang, "MSG"), "")
            ElseIf strResult(0) = "0" And strErrFlg = "N" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strTxnFlg = "N"
                If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            strTxnFlg = "N"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

            Return strResult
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
    ''' Rebuilds the grid of an existing entry for view or edit. It refreshes the product and
    ''' approval settings for M, U and V, copies the record status into the environment, then loads
    ''' the ledger lines and share details and writes one ITEMDET row per serial. The return is the
    ''' grid as attribute-format XML, or "0" when the status lookup fails or the lines carry a Msg
    ''' column, or "2" for M and "3" for V when the lines cannot be read.
    ''' </summary>
    Private Function FnGetTxnDetForEdit() As String
        Try
            Dim strResult(2), strRes1() As String

            Dim IntLp As Integer = 1
            Dim IntLp1 As Integer = 0
            Dim intLp2 As Integer = 1

            dsDum = New DataSet

            dsHdrDet = New DataSet
            dsResult = New DataSet
            dsHdrUnqDet = New DataSet

            ' The operation's product row supplies PrdID and the AppropReq flag; the branch,
            ' currency and mode come from the request.
            If strOperation = "M" Or strOperation = "U" Or strOperation = "V" Then
                strRes1 = objDalTxn.Fn_SAM_sSelOprtnPrdID(strUniqueID, dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID"), strMnuId)
                If strRes1(0) = "-1" Then
                    dsDum = objTdll.FnXMLToDS(strRes1(1))
                End If

                objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
                If dsDum.Tables.Count <> 0 Then
                    If dsDum.Tables(0).Rows.Count <> 0 Then

                        dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dsDum.Tables(0).Rows(0).Item("PrdID")
                        dsCus.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = dsDum.Tables(0).Rows(0).Item("ShowApprop")
                        dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = strOprBrID
                        dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                        dsCus.Tables("TBLCONTROL").Rows(0).Item("OprtnMode") = strOperation
                    End If
                Else

                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = ""
                    dsCus.Tables("TBLCONTROL").Rows(0).Item("AppropReq") = ""

                End If
            End If

            With dsCus.Tables("INT_tInstLdgrHdr").Rows(0)
                stroprID = .Item("OprID")
                IntInsGrp = .Item("InsGrpID")
            End With

            Dim strLcOper As String
            ' strLcOper tells the line lookup which records to read: "Y" for H, "V" for V and "N"
            ' for the other operations.
            If strOperation = "H" Then
                strLcOper = "Y"
            Else
                If strOperation = "V" Then
                    strLcOper = "V"
                Else
                    strLcOper = "N"
                End If
            End If
            strResult = objDalTxn.Func_CUS_sFetchRecdStat(strUniqueID, strOprBrID, IntInsGrp, strBusnDt, strIDHFetch)

            ' A status reply with rows copies SendToEdit, LstModBy and LstModDt into the
            ' environment. An empty reply sets the status to "0", which skips the load below.
            If Not strResult(0) = "0" Then
                dsDum = objTdll.FnXMLToDS(strResult(1))
                If dsDum.Tables.Count > 0 Then
                    If dsDum.Tables(0).Rows.Count > 0 Then
                        With objBnkSysGen
                            .FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDum.Tables(0).Rows(0).Item("SendToEdit"))
                            .FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDum.Tables(0).Rows(0).Item("LstModBy"))
                            .FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDum.Tables(0).Rows(0).Item("LstModDt"))
                        End With
                        strResult(0) = "-1"
                    Else
                        strResult(0) = "0"
                    End If
                Else
                    strResult(0) = "0"
                End If
            End If

            If Not strResult(0) = "0" Then
                'GET TRANSACTION DETAILS
                Dim dsInstLdgr As New DataSet
                ' FnInitResultDS reads stroprID, taken from the header just above, to add one
                ' column per GL head of the operation.
                FnInitResultDS()
                strResult = objDalTxn.Fn_CUS_sInstLdgr_SEL(strUniqueID, strOprBrID, strMnuId, stroprID, strBusnDt, IntInsGrp, strLcOper, strJVNo, strIDHFetch)
                If Not strResult(0) = "0" Then
                    dsDum = objTdll.FnXMLToDS(strResult(1))
                    'GET SHARE DETAILS
                    strRes1 = objDalTxn.Fn_DIV_sInstLdgr_SEL(strUniqueID, strOprBrID, strMnuId, stroprID, strBusnDt, IntInsGrp)
                    dsInstLdgr = objTdll.FnXMLToDS(strRes1(1))
                    If Not dsDum.Tables.Count = 0 Then
                        If Not dsDum.Tables(0).Columns.Contains("Msg") Then
                            Dim sum As Double
                            Dim decimalplace1 As Integer
                            ' Table 1 of the reply lists the serial numbers. Table 0 holds the
                            ' ledger lines, which are filtered per serial through the table's
                            ' DefaultView.
                            For IntLp5 As Integer = 0 To dsDum.Tables(intLp2).Rows.Count - 1

                                Dim dvSearch As New DataView(dsDum.Tables(IntLp1))
                                dvSearch.Table.DefaultView.RowFilter = "InsGrpSlNo ='" & dsDum.Tables(intLp2).Rows(IntLp5).Item("insgrpSlno") & "'"
                                dvSearch.RowStateFilter = DataViewRowState.ModifiedCurrent

                                Dim drResAppRecBlank As DataRow
                                ' A blank row is appended and then filled through the index
                                ' decimalplace1. That index counts the rows added so far, so it
                                ' always points at the new row.
                                drResAppRecBlank = dsResult.Tables(0).NewRow()
                                dsResult.Tables(0).Rows.Add(drResAppRecBlank)

                                Dim drFormRec As DataRow = dsResult.Tables(0).Rows(decimalplace1)

                                With drFormRec
                                    .Item("HeadName") = dvSearch.Table.DefaultView(0).Item("SetlmntName")
                                    .Item("BrID") = dvSearch.Table.DefaultView(0).Item("BrID")
                                    .Item("PrdID") = dvSearch.Table.DefaultView(0).Item("PrdID")
                                    ' Every pass copies the same share details into the header.
                                    ' The header ends with the account, branch and currency of the
                                    ' last serial read.
                                    .Item("ProdID") = dsInstLdgr.Tables(0).Rows(0).Item("CusPrdID")
                                    .Item("AcctID") = dvSearch.Table.DefaultView(0).Item("AcctID")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = dvSearch.Table.DefaultView(0).Item("AcctID")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = dvSearch.Table.DefaultView(0).Item("BrID")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("ProdID") = dsInstLdgr.Tables(0).Rows(0).Item("CusPrdID")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = dvSearch.Table.DefaultView(0).Item("CyID")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("NoOfShr") = dsInstLdgr.Tables(0).Rows(0).Item("NoOfShr")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("ShrAmt") = dsInstLdgr.Tables(0).Rows(0).Item("ShrAmt")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CertNo") = dsInstLdgr.Tables(0).Rows(0).Item("CertNo")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DistFrom") = dsInstLdgr.Tables(0).Rows(0).Item("DivRate")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DistTo") = dsInstLdgr.Tables(0).Rows(0).Item("DivAmt")
                                    dsCus.Tables("TBLCONTROL").Rows(0).Item("ShareAmount") = dsInstLdgr.Tables(0).Rows(0).Item("PerShrAmt")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSPrdId") = dsInstLdgr.Tables(0).Rows(0).Item("PrdID")
                                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BRSAcctID") = dsInstLdgr.Tables(0).Rows(0).Item("AcctID")
                                    .Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                    .Item("InsGrpID") = IntInsGrp

                                    .Item("TxnBranch") = dvSearch.Table.DefaultView(0).Item("TxnBrID")
                                    .Item("TxnProduct") = dvSearch.Table.DefaultView(0).Item("TxnPrdID")
                                    .Item("TxnACNo") = dvSearch.Table.DefaultView(0).Item("TxnAcctNo")
                                    .Item("TxnJVNo") = dvSearch.Table.DefaultView(0).Item("TxnJVNo")
                                    strJVNo = dvSearch.Table.DefaultView(0).Item("TxnJVNo")
                                    .Item("TxnChqNo") = dvSearch.Table.DefaultView(0).Item("InstrNo")
                                    If Not IsNothing(dvSearch.Table.DefaultView(0).Item("InstrDt")) Then
                                        .Item("TxnChqDt") = Convert.ToString(dvSearch.Table.DefaultView(0).Item("InstrDt"), cul)
                                    Else
                                        .Item("TxnChqDt") = dvSearch.Table.DefaultView(0).Item("InstrDt")
                                    End If
                                    .Item("TxnDraweeBnk") = dvSearch.Table.DefaultView(0).Item("DrawnBnk")
                                    .Item("TxnDraweeBrn") = dvSearch.Table.DefaultView(0).Item("DrawnBr")
                                    .Item("TxnInFavour") = "OprtnID24"
                                    .Item("GLType") = dvSearch.Table.DefaultView(0).Item("GLHeadIdCD")
                                    .Item("GLHead") = dvSearch.Table.DefaultView(0).Item("GLHead")

                                    If Not IsNothing(dvSearch.Table.DefaultView(0).Item("ValueDt")) Then
                                        .Item("ValueDt") = Convert.ToString(dvSearch.Table.DefaultView(0).Item("ValueDt"), cul)
                                    Else
                                        .Item("ValueDt") = dvSearch.Table.DefaultView(0).Item("ValueDt")
                                    End If
                                    If Not IsNothing(dvSearch.Table.DefaultView(0).Item("AvailDt")) Then
                                        .Item("AvailDt") = Convert.ToString(dvSearch.Table.DefaultView(0).Item("AvailDt"), cul)
                                    Else
                                        .Item("AvailDt") = dvSearch.Table.DefaultView(0).Item("AvailDt")
                                    End If
                                    .Item("Narration") = dvSearch.Table.DefaultView(0).Item("Narration")

                                    .Item("Option") = dvSearch.Table.DefaultView(0).Item("SetGLHeadID")

                                    .Item("PKID") = dvSearch.Table.DefaultView(0).Item("PK_ID")
                                    .Item("IDHID") = dvSearch.Table.DefaultView(0).Item("IDHID")
                                    .Item("AutoCr") = dvSearch.Table.DefaultView(0).Item("AutoCr")
                                    .Item("GLHeadGrp") = dvSearch.Table.DefaultView(0).Item("GLHeadGrp")
                                    .Item("VchType") = dvSearch.Table.DefaultView(0).Item("VchType")
                                    .Item("InsGrpSlNo") = dvSearch.Table.DefaultView(0).Item("InsGrpSlNo")

                                    .Item("AOprtnID") = dvSearch.Table.DefaultView(0).Item("AOprtnID")
                                    .Item("DTXTAOprtnID") = dvSearch.Table.DefaultView(0).Item("DTXTAOprtnID")
                                    .Item("DLTXTTrnProduct") = dvSearch.Table.DefaultView(0).Item("DLTXTTrnProduct")
                                    .Item("DLTXTTrnACNo") = dvSearch.Table.DefaultView(0).Item("DLTXTTrnACNo")
                                    .Item("DLTXTTrnBranchName") = dvSearch.Table.DefaultView(0).Item("DLTXTTrnBranchName")
                                    .Item("IsIDH") = dvSearch.Table.DefaultView(0).Item("IsIDH")
                                    .Item("GrdRecStatus") = dvSearch.Table.DefaultView(0).Item("GrdRecStatus")
                                    .Item("TokenNo") = dvSearch.Table.DefaultView(0).Item("TokenNo")
                                    .Item("NoOfShr") = dsInstLdgr.Tables(0).Rows(0).Item("NoOfShr")
                                    .Item("ShrAmt") = dsInstLdgr.Tables(0).Rows(0).Item("ShrAmt")
                                    .Item("ShareAmount") = dsInstLdgr.Tables(0).Rows(0).Item("PerShrAmt")
                                    .Item("CertNo") = dsInstLdgr.Tables(0).Rows(0).Item("CertNo")
                                    .Item("DistFrom") = dsInstLdgr.Tables(0).Rows(0).Item("DivRate")
                                    .Item("DistTo") = dsInstLdgr.Tables(0).Rows(0).Item("DivAmt")
                                    .Item("BRSPrdID") = dsInstLdgr.Tables(0).Rows(0).Item("PrdID")
                                    .Item("BRSAcctID") = dsInstLdgr.Tables(0).Rows(0).Item("AcctID")
                                    ' HdrUnqID numbers the transactions. The first row gets 1; a
                                    ' row whose TxnID equals the previous row's reuses that
                                    ' number, and any other row takes the next number. TxnIDs A,
                                    ' A, B give 1, 1, 2.
                                    If decimalplace1 = 0 Then
                                        .Item("HdrUnqID") = IntLp
                                    Else
                                        If dvSearch.Table.DefaultView(0).Item("TxnID") = dsResult.Tables(0).Rows(decimalplace1 - 1).Item("TxnID") Then
                                            .Item("HdrUnqID") = dsResult.Tables(0).Rows(decimalplace1 - 1).Item("HdrUnqID")
                                        Else
                                            IntLp = IntLp + 1
                                            .Item("HdrUnqID") = IntLp
                                        End If
                                    End If
                                    .Item("TxnID") = dvSearch.Table.DefaultView(0).Item("TxnID")
                                    .Item("FASTxnID") = dvSearch.Table.DefaultView(0).Item("FASTxnID")
                                    .Item("CyID") = dvSearch.Table.DefaultView(0).Item("CyID")
                                    .Item("TmpVch") = dvSearch.Table.DefaultView(0).Item("TmpVch")
                                    .Item("OprID") = dvSearch.Table.DefaultView(0).Item("OprID")
                                    .Item("Purpose") = ""
                                    ' sum totals the TxnAmt of every line for this serial, and
                                    ' TxnAmount ends at that total. Each line's amount also goes
                                    ' into the column named by its GLHeadName. Lines of 100 and 25
                                    ' give TxnAmount 125; sum is reset after the row.
                                    For inti = 0 To dvSearch.Table.DefaultView.Count - 1
                                        sum += CDbl(dvSearch.Table.DefaultView(inti).Item("TxnAmt"))
                                        .Item("TxnAmount") = sum
                                        .Item(dvSearch.Table.DefaultView(inti).Item("GLHeadName")) = dvSearch.Table.DefaultView(inti).Item("TxnAmt")

                                    Next
                                End With

                                sum = 0.0
                                decimalplace1 += 1
                                ' The approve and reject flags come from the serial's first line.
                                ' FnSelect passes them to FnReturnRecStatusTxn.
                                Strapprove = dvSearch.Table.DefaultView(0).Item("Approve")
                                StrReject = dvSearch.Table.DefaultView(0).Item("Reject")

                                ' The appropriation is rebuilt for each serial, so
                                ' TBLCONTROL.ActualApp reflects every pass.
                                FnFetchAppropDetEdit(dvSearch)

                            Next
                            Return objTdll.FnXMLInAttrFrmt(dsResult)

                        Else
                            Strapprove = "N"
                            StrReject = "N"
                            Return "0"

                        End If
                    Else

                        If strOperation = "M" Then
                            Strapprove = "Y"
                            StrReject = "N"
                            Return "2"
                        ElseIf strOperation = "V" Then
                            Strapprove = "Y"
                            StrReject = "N"
                            Return "3"
                        End If

                    End If
                Else
                    If strOperation = "M" Then
                        Strapprove = "Y"
                        StrReject = "N"
                        Return "2"
                    ElseIf strOperation = "V" Then
                        Strapprove = "Y"
                        StrReject = "N"
                        Return "3"
                    End If

                End If
            Else
                Strapprove = "N"
                StrReject = "N"
                Return "0"
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates dsResult with an ITEMDET table whose columns match what FnGetTxnDetForEdit writes.
    ''' One string column per GL head returned by Func_sSelOprsOptions for stroprID is inserted
    ''' after TxnAmount. A GL head name that repeats one of the fixed names makes Columns.Add throw
    ''' a DuplicateNameException.
    ''' </summary>
    Private Function FnInitResultDS()
        Try
            Dim dcCol As DataColumnCollection
            Dim intLpC As Integer
            Dim strResult(2) As String

            dsResult = New DataSet
            dsResult.Tables.Add("ITEMDET")
            dcCol = dsResult.Tables(0).Columns

            dsHdrDet = New DataSet
            strResult = objDalTxn.Func_sSelOprsOptions(strUniqueID, stroprID)
            dsHdrDet = objTdll.FnXMLToDS(strResult(1))

            With dcCol
                .Add("HeadName", Type.GetType("System.String"))
                .Add("BrID", Type.GetType("System.String"))
                .Add("PrdID", Type.GetType("System.String"))
                .Add("AcctID", Type.GetType("System.String"))
                .Add("TxnAmount", Type.GetType("System.String"))
                For intLpC = 0 To dsHdrDet.Tables(0).Rows.Count - 1
                    .Add(dsHdrDet.Tables(0).Rows(intLpC).Item("GLHeadName"), Type.GetType("System.String"))

                Next
                .Add("TxnBranch", Type.GetType("System.String"))
                .Add("CVNo", Type.GetType("System.String"))

                ' TokenNo, PKID and InsGrpSlNo are Int32 columns; every other column is a string.
                .Add("TokenNo", Type.GetType("System.Int32"))
                .Add("TxnProduct", Type.GetType("System.String"))
                .Add("TxnACNo", Type.GetType("System.String"))
                .Add("TxnJVNo", Type.GetType("System.String"))
                .Add("TxnChqNo", Type.GetType("System.String"))
                .Add("TxnChqDt", Type.GetType("System.String"))
                .Add("TxnDraweeBnk", Type.GetType("System.String"))
                .Add("TxnDraweeBrn", Type.GetType("System.String"))
                .Add("TxnInFavour", Type.GetType("System.String"))

                .Add("GLType", Type.GetType("System.String"))
                .Add("GLHead", Type.GetType("System.String"))
                .Add("ValueDt", Type.GetType("System.String"))
                .Add("AvailDt", Type.GetType("System.String"))
                .Add("Narration", Type.GetType("System.String"))
                .Add("Option", Type.GetType("System.String"))
                .Add("PKID", Type.GetType("System.Int32"))
                .Add("IDHID", Type.GetType("System.String"))
                .Add("AutoCr", Type.GetType("System.String"))
                .Add("GLHeadGrp", Type.GetType("System.String"))
                .Add("VchType", Type.GetType("System.String"))
                .Add("InsGrpSlNo", Type.GetType("System.Int32"))
                .Add("HdrUnqID", Type.GetType("System.String"))
                .Add("CyID", Type.GetType("System.String"))

                .Add("AOprtnID", Type.GetType("System.String"))
                .Add("DTXTAOprtnID", Type.GetType("System.String"))
                .Add("DLTXTTrnProduct", Type.GetType("System.String"))
                .Add("DLTXTTrnACNo", Type.GetType("System.String"))
                .Add("DLTXTTrnBranchName", Type.GetType("System.String"))
                .Add("IsIDH", Type.GetType("System.String"))
                .Add("GrdRecStatus", Type.GetType("System.String"))
                .Add("TmpVch", Type.GetType("System.String"))
                .Add("TxnID", Type.GetType("System.String"))
                .Add("NoOfShr", Type.GetType("System.String"))
                .Add("ShrAmt", Type.GetType("System.String"))
                .Add("ShareAmount", Type.GetType("System.String"))

                .Add("CertNo", Type.GetType("System.String"))
                .Add("DistFrom", Type.GetType("System.String"))
                .Add("DistTo", Type.GetType("System.String"))
                .Add("FASTxnID", Type.GetType("System.String"))
                .Add("Approve", Type.GetType("System.String"))
                .Add("Reject", Type.GetType("System.String"))

                .Add("ExpiryDt", Type.GetType("System.String"))
                .Add("RepayStDt", Type.GetType("System.String"))
                .Add("LnAmt", Type.GetType("System.String"))
                .Add("OprID", Type.GetType("System.String"))

                .Add("BusnDt", Type.GetType("System.String"))
                .Add("Purpose", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.String"))
                .Add("RepayAmt", Type.GetType("System.String"))

                .Add("ProdID", Type.GetType("System.String"))
                .Add("BRSAcctID", Type.GetType("System.String"))
                .Add("BRSPrdId", Type.GetType("System.String"))

            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Approves an entry inside one transaction. It loads the parent details, checks and records
    ''' the approval, and on a reply of "1" posts the journal through FnJLPosting_DIV and approves
    ''' the ledger entry. It then writes history and removes the entry's unauthorised record and the
    ''' parent's. Replies "2" to "5" only choose P003, P007, P010 or P008. A final status of "0"
    ''' rolls back; anything else commits.
    ''' </summary>
    Private Function FnApproveTransDet(ByVal StrXML As String, ByVal AllowOverride As Boolean)
        Try
            Dim strResult(2), strResult1(2), StrRes(4) As String
            Dim blnContinue As Boolean

            blnContinue = True
            strMsgID = ""
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.dTXNLEVEL_READCOMMITED)
            strTxnFlg = "Y"
            ' A failed parent lookup stops here, and its reply text becomes the message.
            strResult = FnGetParentDetls()
            If strResult(0) = "-1" Then
                strResult = objApprval.FnChkApprvTXN(strUniqueID, FnRtnXMLForApprvl())
                If strResult(0) = "-1" Then
                    strResult = objApprval.FnApproveTXN(strUniqueID, FnRtnXMLForApprvl())
                    If strResult(0) = "1" Then
                        ObjILP.ScrXmlCaption = ScrXmlCaption
                        strResult1 = ObjAutoRen.FnJLPosting_DIV(strUniqueID, strUserID, strBusnDt, strOprBrID, StrXML, AllowOverride)
                        ' A failed journal posting clears blnContinue. The ledger approval still
                        ' runs, but history and cleanup are skipped and the status becomes "0", so
                        ' everything is rolled back.
                        If strResult1(0) <> "-1" Then blnContinue = False
                        strResult1 = objDalTxn.FnJL_GetLdgrDetl_CUS(strUniqueID, strOprBrID, strUserID, strBusnDt, StrXML, IntInsGrp)
                        StrRes = ObjILP.FnApproveInstLdgrEntry(strUniqueID, StrXML, "INT", "", AllowOverride, 0)
                        If StrRes(0) = "-1" Then
                            IntInsGrp = StrRes(1)
                            stroprID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")
                            If blnContinue Then
                                strResult = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                                If strResult(0) = "-1" Then
                                    strResult = objApprval.FnDeleteUnAuthTXN(strUniqueID, FnRtnXMLForApprvl())
                                End If
                                strMsgs = ""
                                ' A value in StrRes(2) other than "0" is placed into P042's text,
                                ' which is added after the main message.
                                If StrRes(2) <> "0" Then
                                    strMsgs = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrRes(2).ToString, objTdll.FNReadResource("P042", strLang, "MSG"))
                                End If
                                strMsgID = "P003"
                                strResult(0) = "-1"
                                If _ParentMnuId <> "" Then
                                    FnDelParentFrmUnAuth()
                                End If
                            Else
                                strResult(0) = "0"
                            End If
                        Else
                            strResult(0) = "0"
                            StrErrMsg = StrRes(1)
                        End If
                    ElseIf strResult(0) = "2" Then
                        strMsgID = "P003"
                        strResult(0) = "-1"
                    ElseIf strResult(0) = "3" Then
                        strMsgID = "P007"
                        strResult(0) = "-1"
                    ElseIf strResult(0) = "4" Then
                        strMsgID = "P010"
                        strResult(0) = "-1"
                    ElseIf strResult(0) = "5" Then
                        strMsgID = "P008"
                        strResult(0) = "-1"
                    End If
                Else
                    strResult(0) = "0"
                End If
                ' Func_CUS_sINSInstLdgr_H runs here for every other outcome mapped to "-1"; the
                ' final approval has already run it above.
                If strResult(0) = "-1" And StrRes(0) <> "-1" Then
                    strResult = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                End If
            Else
                StrErrMsg = strResult(1)
                strResult(0) = "0"
            End If

            ' The commit happens for any status other than "0"; a "0" resets a zero group to 1 in
            ' the header and rolls back.
            If strResult(0) <> "0" Then
                strResult1(0) = "-1"
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                If dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 0 Then
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = 1
                End If
                strResult1(0) = "0"
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            If strMsgID <> "" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "PROCESS", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                If strMsgs <> "" Then
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P042", "Process", strMsgs, "")
                End If
            End If
            strResult1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            Return strResult1
        Catch ex As Exception
            ' The rollback is unconditional here, since the transaction is begun before anything
            ' that can throw inside the Try.
            objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Reparses strXML into a new DataSet, replacing the caller's DS through ByRef, and marks
    ''' TxnSrc "M". It writes the changed XML back into strXML and loads the shared fields that
    ''' later steps read. It must run before any method that uses strUniqueID, strOperation, the
    ''' branch, the user or the business date.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet

            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            DS.Tables("TBLCONTROL").Rows(0).Item("TxnSrc") = "M"
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)


            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrId")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evLogDt")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyId")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
                strLogDate = .FnRtnEntColValue(Coln, "evDateTime")

            End With

            strBsnsXML = DS.Tables("TBLCONTROL").Rows(0).Item("BOXML")
            ' strScrMnVal joins the values in the order of strScrKeyVal. For example, OprID 5,
            ' branch 1, product 46 and account 250 give "5|1|46|250|" followed by the business
            ' date. FnSetDraft uses it as the draft key.
            strScrKeyVal = "OprID|BrID|PrdID|AcctID|BusnDt"
            strScrMnVal = DS.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") & "|" & DS.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") & "|" & DS.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") & "|" & DS.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") & "|" & strBusnDt
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            stroprID = DS.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")
            strUniqueID = strMnuId + strUserID + strLogDate
            ' Each of these reads expects its column in the parsed XML; a missing column makes the
            ' lookup throw, and the exception is passed on.
            IntInsGrp = DS.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID")
            StrtblNm = "INT_tInstLdgrHdr"
            strIDHFetch = DS.Tables("TBLCONTROL").Rows(0).Item("CHKForIDH")
            strJVNo = ""
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Routes confirm tags: NC and GC insert, MC updates, A approves and R rejects. Any other tag
    ''' returns an empty array.
    ''' </summary>
    Private Function FnConfirm(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()
        Dim StrConfirm(2) As String
        Dim strstatus(2) As String

        If strstatus(0) <> "0" Then
            If strOperation = "NC" Or strOperation = "GC" Then
                StrConfirm = FnInsertTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "MC" Then
                StrConfirm = FnUpdateTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "A" Then
                StrConfirm = FnApproveTransDet(XMLStr, AllowOverride)
            ElseIf strOperation = "R" Then
                StrConfirm = FnReject(XMLStr, AllowOverride)
            End If
        Else
            StrConfirm(0) = "0"
            StrConfirm(1) = XMLStr
        End If
        Return StrConfirm
    End Function

    ''' <summary>
    ''' Saves the screen as a draft in one transaction. A new draft keyed by strScrMnVal is inserted
    ''' when TBLCONTROLDEF.HDU_PK_ID is empty; otherwise the draft with that ID is updated. A reply
    ''' of "0" rolls back with P026, and any other reply commits with P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Dim strResult(2) As String

        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.dTXNLEVEL_READCOMMITED)
            strTxnFlg = "Y"

            With objDraft
                If dsCus.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                    strResult = .FnInsertDraft(strUniqueID, strMnuId, strScrMnVal, strOprBrID, _
                     "", strXml, strUserID, strLogDt)
                Else
                    strResult = .FnUpdateDraft(strUniqueID, dsCus.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), _
                      "", strXml, strUserID, strLogDt)
                End If
            End With

            If strResult(0) = "0" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                strResult(0) = "0"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P026", "ERROR", objTdll.FNReadResource("P026", strLang, "MSG"), "")   'Error in draft
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            Else

                objTxn.FuncCommitTransaction(strUniqueID)
                strResult(0) = "-1"
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "Process", objTdll.FNReadResource("P005", strLang, "MSG"), "")
                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            End If
            objTxn.FuncCloseConnection(strUniqueID)

            Return strResult
        Catch ex As Exception

            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
                objTxn.FuncCloseConnection(strUniqueID)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rejects an entry in one transaction, calling FnRejectTXN, Fn_CUS_sInstLdgr_RJT and the
    ''' history write in turn, each only if the previous one returned "-1". When all three succeed
    ''' it commits with P004; otherwise it rolls back with E001.
    ''' </summary>
    Private Function FnReject(ByVal Xmlstr As String, ByVal AllowOverride As Boolean) As String()
        Dim strResult(2) As String

        Try
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.dTXNLEVEL_READCOMMITED)
            strTxnFlg = "Y"
            strResult = objApprval.FnRejectTXN(strUniqueID, FnRtnXMLForApprvl())

            If strResult(0) = "-1" Then
                strResult = objDalTxn.Fn_CUS_sInstLdgr_RJT(strUniqueID, strOprBrID, IntInsGrp, strBusnDt, AllowOverride)
                If strResult(0) = "-1" Then
                    strResult = objDalTxn.Func_CUS_sINSInstLdgr_H(strOprBrID, IntInsGrp, strBusnDt, strUniqueID)
                End If
            End If

            If strResult(0) = "-1" Then
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")   '"Transaction Rejected."
                objTxn.FuncCommitTransaction(strUniqueID)
            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "Error", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If

            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)

            Return strResult
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUniqueID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Routes fetches: V, M and H rebuild the entry through FnFetchForEdit, while G and U load a
    ''' draft or an unauthorised record through FnFetchForHDU.
    ''' </summary>
    Private Function FnSelect(ByVal strXML As String) As String()
        Dim strRes() As String
        Try
            ReDim strRes(2)
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "V", "M", "H"
                    strRes = FnFetchForEdit()
                Case "G", "U"
                    strRes = FnFetchForHDU(strXML)

            End Select
            ' Except for G and H, the record status in ColnEntVar is set from the Strapprove and
            ' StrReject values that the fetch has just filled.
            If Not strOperation = "G" And Not strOperation = "H" Then
                objBnkSys.FnReturnRecStatusTxn(strUniqueID, strLang, FnRtnXMLForApprvl(), ColnEntVar, Strapprove, StrReject)
            End If

            Return strRes
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Loads an entry for U (the unauthorised record with ID strPKID) or G (the draft with ID
    ''' strPKID). For U it reads the operation and group from the queue, the header count and the
    ''' key records, rebuilds the grid into BOXML and fetches the customer ID. For G it unescapes
    ''' the stored draft and copies selected tag values into the header. Any reply other than "-1"
    ''' adds V017.
    ''' </summary>
    Private Function FnFetchForHDU(ByVal strXml As String) As String()
        Dim dsTemp2 As DataSet
        Dim IntCont As Integer
        Dim strBrID, strRes() As String

        Try
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strTxnFlg = "Y"
            ReDim strRes(2)
            dsApproval = New DataSet
            dsCus = New DataSet

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsCus, StrErrMsg, XMLSchema)
            Select Case strOperation
                Case "U"

                    strRes = objDalTxn.Func_CUS_sSelUNAuthorisedRec(strUniqueID, strPKID)

                    dsApproval = objTdll.FnXMLToDS(strRes(1))
                    strRes = objApprval.FnGETUnAuthTXN(strUniqueID, strPKID)
                    dsApproval = New DataSet
                    dsApproval = objTdll.FnXMLToDS(strRes(1))

                    With dsApproval
                        If Not .Tables(0).Rows.Count = 0 Then
                            strOprBrID = strOprBrID
                            stroprID = .Tables(0).Rows(0).Item("OprtnID")
                            IntInsGrp = .Tables(0).Rows(0).Item("InsGrpID")
                            ' strBusnDt is reformatted as dd-MM-yyyy here and stays that way for
                            ' the rest of the request. CDate reads the stored value with the
                            ' thread's current culture.
                            strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                            strMnuId = strMnuId
                            strRes = objDalTxn.Func_CUS_sSelHdrCntForInsGrpID(strUniqueID, IntInsGrp, strBusnDt, strOprBrID)
                            ' An empty count leaves IntCont at 0, and 0 is what goes into HdrCnt.
                            If Not strRes(1) = "" Then
                                IntCont = strRes(1)
                            End If

                            Dim dtdsDTl As String
                            dsTemp2 = New DataSet
                            dtdsDTl = .Tables(0).Rows(0).Item("BusnDt")
                            strRes = objDalTxn.FnGetKeyRecs(strUniqueID, stroprID, IntInsGrp, strBusnDt)
                            If strRes(0) <> "0" Then
                                dsTemp2 = objTdll.FnXMLToDS(strRes(1))
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = dsTemp2.Tables(0).Rows(0).Item("BrId")
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = dsTemp2.Tables(0).Rows(0).Item("PrdID")
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = dsTemp2.Tables(0).Rows(0).Item("AcctID")
                                dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID
                                dsCus.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntCont
                                Dim strRetValTxn As String = FnGetTxnDetForEdit()
                                ' Only grid XML is stored in BOXML. The codes "0", "2" and "3", an
                                ' empty reply and Nothing all count as failure.
                                If strRetValTxn <> "" And strRetValTxn <> "0" And strRetValTxn <> "2" And strRetValTxn <> "3" Then
                                    dsCus.Tables("TBLCONTROL").Rows(0).Item("BOXML") = strRetValTxn
                                    strRes(0) = "-1"
                                Else
                                    strRes(0) = "0"
                                End If

                                Dim strTRSRes() As String
                                ReDim strTRSRes(2)

                                strAcctID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID")
                                strBrID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID")
                                strPrdID = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID")
                                strTRSRes = objDalTxn.Fn_CSH_sSelImageCusID(strUniqueID, strBrID, strPrdID, strAcctID)
                                If strTRSRes(0) = "-1" Then
                                    dsCus.Tables("TBLCONTROL").Rows(0).Item("CusID") = strTRSRes(1)
                                End If
                            End If
                        End If
                    End With
                Case "G"
                    strRes = objDraft.FnGetDraft(strUniqueID, strPKID)

                    ' Stored drafts hold escaped XML. Unescaping, including double-escaped
                    ' brackets, turns the nested markup into elements that GetTagValue can find.
                    strRes(1) = strRes(1).Replace("&lt;", "<")

                    strRes(1) = strRes(1).Replace("&gt;", ">")

                    strRes(1) = strRes(1).Replace("&amp;gt;", ">")

                    strRes(1) = strRes(1).Replace("&amp;lt;", "<")

                    ' Each value is the inner XML of the first element with that name anywhere in
                    ' the draft, or "" when the draft has none.
                    dsCus.Tables("TBLCONTROL").Rows(0).Item("BOXML") = GetTagValue(strRes(1), "BOXML")
                    dsCus.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = GetTagValue(strRes(1), "HdrCnt")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID") = GetTagValue(strRes(1), "OprID")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("BrID") = GetTagValue(strRes(1), "BrID")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DBrID") = GetTagValue(strRes(1), "DBrID")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("PrdID") = GetTagValue(strRes(1), "PrdID")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("AcctID") = GetTagValue(strRes(1), "AcctID")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("DAcctID") = GetTagValue(strRes(1), "DAcctID")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("InsGrpID") = GetTagValue(strRes(1), "InsGrpID")
                    dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("CyID") = strCyID


                    dsCus.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
            End Select

            If strRes(0) = "-1" Then

            Else
                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTdll.FNReadResource("V017", strLang, "MSG"))
            End If
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            Return strRes

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' For M, H and V, rebuilds the grid through FnGetTxnDetForEdit. On success it stores the grid
    ''' in BOXML together with the header count and the mode. Code "2" adds V038, "3" adds P019, and
    ''' "0" adds V002 with the InsGrpID caption filled in.
    ''' </summary>
    Private Function FnFetchForEdit() As String()
        Dim StrchngeXml As String
        Dim strRes() As String
        Dim IntCont As Integer
        Try
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strTxnFlg = "Y"
            ReDim strRes(2)
            If strOperation = "M" Or strOperation = "H" Or strOperation = "V" Then
                StrchngeXml = FnGetTxnDetForEdit()
                If StrchngeXml <> "0" And StrchngeXml <> "2" And StrchngeXml <> "3" Then

                    strRes = objDalTxn.Func_CUS_sSelHdrCntForInsGrpID(strUniqueID, IntInsGrp, strBusnDt, strOprBrID)
                    If Not strRes(1) = "" Then
                        IntCont = strRes(1)

                    End If
                    dsCus.Tables("TBLCONTROL").Rows(0).Item("HdrCnt") = IntCont
                    strBusnDt = Format(CDate(strBusnDt), "dd-MM-yyyy")
                    dsCus.Tables("TBLCONTROL").Rows(0).Item("BOXML") = StrchngeXml
                    dsCus.Tables("TBLCONTROL").Rows(0).Item("OprtnMode") = strOperation
                    strRes(0) = "-1"

                ElseIf StrchngeXml = "2" Then
                    strRes(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V038", "Process", objTdll.FNReadResource("V038", strLang, "MSG"))
                ElseIf StrchngeXml = "3" Then
                    strRes(0) = "0"
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "Process", objTdll.FNReadResource("P019", strLang, "MSG"))
                Else
                    ' FnReadCaption takes the InsGrpID caption from the caption XML, and
                    ' FnAssgnMsgParam places it into V002's text.
                    strRes(0) = "0"
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, "InsGrpID")
                    strerrmsg1 = objTdll.FNReadResource("V002", strLang, "MSG")
                    Dim strerrmsg2 As String = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strerrmsg2, "")

                End If
            End If
            strRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsCus, StrErrMsg)
            Return strRes

        Catch ex As Exception
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function
    ''' <summary>
    ''' Builds the one-row HeaderDetail XML that identifies the entry to the approval calls: the
    ''' menu as ScrID, the header's OprID, the branch, group, business date, creator and creation
    ''' date. TxnSrc is fixed to "LOAN", and the settlement and UI map IDs are empty. It reads dsCus
    ''' and the shared fields, so both must be loaded first.
    ''' </summary>
    Private Function FnRtnXMLForApprvl() As String
        Dim drowUnAuth As DataRow
        Try
            dsApproval = New DataSet
            Dim strres(2) As String
            With dsApproval
                .DataSetName = "DETAIL"
                .Tables.Add("Table")
                Dim dcColns As DataColumnCollection = .Tables(0).Columns
                .Tables(0).TableName = "HeaderDetail"

            End With
            With dsApproval.Tables(0).Columns
                .Add("ScrID", Type.GetType("System.String"))
                .Add("OprtnID", Type.GetType("System.String"))
                .Add("SetlmntID", Type.GetType("System.String"))

                .Add("BrID", Type.GetType("System.String"))
                .Add("UIMapID", Type.GetType("System.String"))
                .Add("InsGrpID", Type.GetType("System.Int32"))
                .Add("BusnDt", Type.GetType("System.String"))
                .Add("TxnSrc", Type.GetType("System.String"))
                .Add("CrtdDt", Type.GetType("System.String"))
                .Add("CrtdBy", Type.GetType("System.String"))
            End With
            drowUnAuth = dsApproval.Tables(0).NewRow()
            dsApproval.Tables(0).Rows.Add(drowUnAuth)
            ' The DataSet is renamed NewDataSet before serialising, so the DETAIL name set above
            ' does not reach the XML.
            dsApproval.DataSetName = "NewDataSet"
            With dsApproval.Tables(0).Rows(0)
                .Item("ScrID") = strMnuId
                .Item("OprtnID") = dsCus.Tables("INT_tInstLdgrHdr").Rows(0).Item("OprID")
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
    ''' Returns the inner XML of the first element named TagName anywhere in Str, or "" when there
    ''' is none. Str must be well-formed XML, otherwise LoadXml throws.
    ''' </summary>
    Private Function GetTagValue(ByVal Str As String, ByVal TagName As String) As String
        Dim Doc As New XmlDocument
        ' With no resolver, loading does not fetch external DTDs or entities referenced in the
        ' text.
        Doc.XmlResolver = Nothing
        Doc.LoadXml(Str)
        Dim elems As XmlNodeList
        elems = Doc.GetElementsByTagName(TagName)
        If elems.Count > 0 Then
            Return elems(0).InnerXml
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Fetches the charges for the first ledger line's option, branch, product and account and
    ''' applies each one through FnAppendAdjChrgs to DsAppr. After every charge the result is
    ''' written into TBLCONTROL.ActualApp. The function returns no value, and an exception is caught
    ''' and dropped, so the caller goes on with DsAppr as it stood.
    ''' </summary>
    Private Function Fn_SAM_sFrameChrgs(ByVal StrUnqID As String, ByVal Dview As DataView, ByRef DsAppr As DataSet) As String
        Try

            Dim strTemp As String
            Dim dsChrg, dsChrgRes As New DataSet
            Dim intChrg As Integer


            strTemp = objBnkSys.Fn_SAM_sGetChrgs(StrUnqID, strMnuId, stroprID, Dview.Table.DefaultView(0).Item("SetGLHeadID"), Dview.Table.DefaultView(0).Item("BrID"), Dview.Table.DefaultView(0).Item("PrdID"), Dview.Table.DefaultView(0).Item("AcctID"), strBusnDt)
            If strTemp <> "" Then
                dsChrg = objTdll.FnXMLToDS(strTemp)
            End If
            ' An empty reply leaves dsChrg with no tables, so no charge is applied.
            If dsChrg.Tables.Count > 0 Then
                If dsChrg.Tables(0).Rows.Count > 0 Then
                    For intChrg = 0 To dsChrg.Tables(0).Rows.Count - 1

                        dsChrgRes = FnAppendAdjChrgs(StrUnqID, dsChrg, intChrg, Dview.Table.DefaultView(0).Item("PrdID"), DsAppr)
                        dsCus.Tables("TBLCONTROL").Rows(0).Item("ActualApp") = objTdll.FnDSToXML(dsChrgRes)

                    Next
                End If
            End If

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Computes one charge with FnChrgRoutine and adds its amount to OverDueAmt, PendAmt,
    ''' CurrDueAmt and CurrPendingAmt of every row with the same option type, zeroing OptnAmt. A row
    ''' is skipped when the table already shows, for its account, branch and product, exactly this
    ''' charge as OverDueAmt with this option type. A charge of 50 on a row with OverDueAmt 200 and
    ''' PendAmt 200 makes both 250. dsTrmp2 is the same object as DsAppr, so the caller sees the
    ''' change; an exception is passed on to the caller.
    ''' </summary>
    Private Function FnAppendAdjChrgs(ByVal StrUnqID As String, ByVal DsChrg As DataSet, ByVal intChrg As Integer, ByVal StrPrdID As String, ByRef DsAppr As DataSet) As DataSet
        Try

            Dim dsTempchrg As New DataSet
            Dim dsTrmp1, dsTrmp2 As New DataSet
            Dim IntLp12 As Integer
            Dim dvSelect As DataView
            Dim Strfilter As String
            ' FnChrgRoutine computes one charge from the product, the charge ID, the base amount
            ' and the period fields of row intChrg. Only row 0 of its result is used below.
            dsTempchrg = ObjChrgCal.FnChrgRoutine(StrUnqID, StrPrdID, DsChrg.Tables(0).Rows(intChrg).Item("PrdChrgID"), DsChrg.Tables(0).Rows(intChrg).Item("Amt"), DsChrg.Tables(0).Rows(intChrg).Item("Yrs"), DsChrg.Tables(0).Rows(intChrg).Item("Mnths"), DsChrg.Tables(0).Rows(intChrg).Item("Days"), DsChrg.Tables(0).Rows(intChrg).Item("CalcDays"))

            'Frame Appr Table For The Chrgs
            dsTrmp2 = DsAppr
            For IntLp12 = 0 To dsTrmp2.Tables(0).Rows.Count - 1
                ' The filter goes on DsAppr's own default view through dvSelect.Table, so it stays
                ' set on that view after this function returns.
                dvSelect = New DataView(dsTrmp2.Tables(0))
                Strfilter = "AcctID='" & dsTrmp2.Tables(0).Rows(IntLp12).Item("AcctID") & "' and BrID='" & dsTrmp2.Tables(0).Rows(IntLp12).Item("BrID") & "' And PrdID='" & dsTrmp2.Tables(0).Rows(IntLp12).Item("PrdID") & "' AND OverDueAmt='" & CDbl(dsTempchrg.Tables(0).Rows(0).Item("ChrgAmt")) & "' AND OptnTypeID='" & dsTempchrg.Tables(0).Rows(0).Item("OptnTypeID") & "'"
                dvSelect.Table.DefaultView.RowFilter = Strfilter
                If dvSelect.Table.DefaultView.Count = 0 Then


                    If dsTempchrg.Tables(0).Rows(0).Item("OptnTypeID") = dsTrmp2.Tables(0).Rows(IntLp12).Item("OptnTypeID") Then
                        dsTrmp2.Tables(0).Rows(IntLp12).Item("OptnAmt") = 0

                        dsTrmp2.Tables(0).Rows(IntLp12).Item("OverDueAmt") = CDbl(dsTrmp2.Tables(0).Rows(IntLp12).Item("OverDueAmt")) + CDbl(dsTempchrg.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsTrmp2.Tables(0).Rows(IntLp12).Item("PendAmt") = CDbl(dsTrmp2.Tables(0).Rows(IntLp12).Item("PendAmt")) + CDbl(dsTempchrg.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsTrmp2.Tables(0).Rows(IntLp12).Item("CurrDueAmt") = CDbl(dsTrmp2.Tables(0).Rows(IntLp12).Item("CurrDueAmt")) + CDbl(dsTempchrg.Tables(0).Rows(0).Item("ChrgAmt"))
                        dsTrmp2.Tables(0).Rows(IntLp12).Item("CurrPendingAmt") = CDbl(dsTrmp2.Tables(0).Rows(IntLp12).Item("CurrPendingAmt")) + CDbl(dsTempchrg.Tables(0).Rows(0).Item("ChrgAmt"))

                    End If

                End If

            Next

            Return dsTrmp2

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Turns DBNull into "" for String, or into 0 for Int16, Int32, Int64 and Double, matching the
    ''' type name case-insensitively after trimming. It then strips CR and LF characters and trims
    ''' the result. The result is text, so a null Int32 comes back as "0", which is why callers
    ''' compare it with "0".
    ''' </summary>
    Public Function FnChkDBNull(ByVal strValue, ByVal StrType)
        Try
            Select Case UCase(Trim(StrType))
                Case UCase("String")
                    If IsDBNull(strValue) Then strValue = ""
                Case UCase("Int16"), UCase("Int32"), UCase("Int64"), UCase("Double")
                    If IsDBNull(strValue) Then strValue = 0
            End Select
            ' CR LF pairs are removed first and then single CR and LF characters, so "12" followed
            ' by a line break becomes "12".
            strValue = Replace(strValue, vbCrLf, "")
            strValue = Replace(strValue, vbCr, "")
            strValue = Replace(strValue, vbLf, "")
            Return Trim(strValue)
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class

End Namespace
