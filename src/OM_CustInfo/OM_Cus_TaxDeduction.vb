Imports System.Globalization

Imports WELNONOFRW.FRW.TTDeveloper
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports System.Collections.ObjectModel


Imports WELNONO.BRValidation

Imports WELNONO.BL_CustInfo

Namespace OM_CustInfo

''' <summary>
''' Views, captures, modifies, approves, rejects and deletes a customer's tax deduction details,
''' exchanging all screen data as XML. Each public entry point first unpacks the incoming XML into
''' the shared dataset dsDep and the event collection ColnEntVar, copies event values such as the
''' operation tag, menu, branch, user and language into fields, and then branches on the operation
''' tag. Writes go through objDal and through the pending-record queue in objApprval inside one
''' RepeatableRead transaction on a connection keyed by a unique id. The shared flag strTxnFlg
''' decides at the end whether that transaction is rolled back or committed. Results are string
''' arrays (indexes 0 to 2): slot 0 is a status that the code treats as "-1" for success and "0" for
''' failure, and slot 1 is the rebuilt screen XML carrying any appended messages.
''' </summary>
Public Class OM_Cus_TaxDeduction
    Dim cul As New System.Globalization.CultureInfo("hi-IN", True)
    Dim strApprove As String
    Dim strReject As String
    Dim DsVald As DataSet
    Dim dsGLHd As DataSet
    Dim dsDum As DataSet
    ''' <summary>
    ''' Working dataset for the current call; FnAsgnXMLToStrVar replaces it with a fresh DataSet on
    ''' each parse, so it never carries rows from an earlier call.
    ''' </summary>
    Dim dsDep As DataSet
    Dim dsRtn As System.Data.DataSet
    Dim dsAdd As DataSet
    Dim dsApproval As DataSet
    Dim dsHdrUnqDet As DataSet
    Dim dsResult As DataSet
    Dim dsHdrDet As DataSet
    ''' <summary>
    ''' Event values parsed from the screen XML (menu, user, branch, operation tag, date time);
    ''' every method reads its context from here rather than from parameters.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Operation tag taken from evOprtnTag by FnAsgnXMLToStrVar; FnFetchFrmDB and FnSetToDB branch
    ''' on it, so that parse must run before either Select.
    ''' </summary>
    Dim strOperation As String
    Dim colParam As Collection
    Dim strMnuId As String, strPKID As String
    Dim strScrMnVal, strScrKeyVal As String, strOprBrID As String
    Dim StrDispFld As String 'This is used to store a display field in UnAuth table
    Dim strCrtdDtTime As String 'This is to store the CreatedDtTime field of UnAuth table
    Dim strScrChangXML As String 'This is used to Load the Screen Changes for UnAuth ScrChng fld
    Dim _ScrXmlSchema As String
    Dim strMode As String
    Dim strCrtdBy As String, snd2edit As String
    Dim strCrtdDt As String, strBusnDt As String, strVchEntry As String
    ''' <summary>
    ''' Shared three-slot result array that FnFetchFrmDB fills and returns directly; the U branch
    ''' replaces it wholesale with the array from FnGETUnAuth.
    ''' </summary>
    Dim strLclRet(2) As String, inti As Integer, intj As Integer
    Dim strCyID As String, strVchNo As String, strVchType As String
    Dim strTxnID As String, strIDHFetch As String, strFASTxnID As String
    Dim strFASID() As String, strBsnsXML As String
    Dim strDelXml As String, strBrID As String
    Dim strGLHeadXML As String 'String to Load Vchr Packt
    Dim stroprID As String, strPrdID As String
    Dim strSellerCode, strAssetType, StrInvoiceNo As String
    Dim StrDateOfPurchase, StrDateOfInstall, StrQty, StrPriceForQty As String
    Dim StrTotalPrice, StrGuranteePeriod, StrGuranteeExpDate As String
    Dim StrServiceProvider, strProvForDepre, strClosureMode, strClosureDate As String
    Dim StrSplRmk1, StrSplRmk2 As String
    Dim AllowOverride, stredit, strHist As String
    Dim strAccountID As String
    Dim StrCommitFld As String
    Dim Strsnd2edit As String, strOPRTN, strAcctID As String
    Dim intInsGrp As Integer, intIBTNo As Integer, strsetlmntID As String
    Dim strHdrPK As String, strJVNo As String
    Dim ObjILP As New clsInstLdgrPosting
    Dim objBL As New WELNONO.CustInfo.BL.BL_MultiInstrumentIssuance
    Dim objDal As New WELNONO.CustInfo.DAL.DAL_Cus_TaxDeduction
    Dim objDraft As New DAL_Draft
    Dim objTdll As New StrManip
    Dim objTxn As New DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objseq As New DAComCon_SeqCreator
    Dim objBConfg As New CBS_Config
    Dim objApprval As New TTUnAuthorized
    Dim objDmdChrg As New clsDmdChrgCalc
    Dim ObjIntCalc As New clsIRC_IntRoutine
    Dim objBRVld As New ClsBRValidation
    Dim objBLCom As New clsBLBusnValidation
    Dim objDALCom As New clsDALBusnValidation
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objBnkSys As New DAL_WELNONO.clsWELNONO
    Dim objBnkSysGen As New WELNONOGEN.clsWELNONOGEN
    Dim objVchEntry As New FAS.clsDAL_VoucherEntry
    Dim ObjApprptn As New DALAppropriation.clsDALAppropriation
    Dim ObjAutoRen As New clsAutoRenewal

    ''' <summary>
    ''' Connection key built as menu + user + date time by FnAsgnXMLToStrVar and FnRtnListItem;
    ''' FnFetchFrmDB and FnDeleteFrmDB open and close their connections under this key.
    ''' </summary>
    Dim strUserID As String, strLogDt As String, strUniqueID As String
    Dim XMLSchema As String, ScrCaptnSchema As String
    Dim StrErrMsg As String
    Dim strResult() As String
    ''' <summary>
    ''' strUnqID is a second connection key built by FnAssgnEvToStr as creator + menu + date time
    ''' with spaces removed; FnSetToDB opens, uses and closes its connection only under this one.
    ''' </summary>
    Dim strConn As String, strUnqID As String, XMLStr As String, tranmode1 As String
    Dim strLinkID As String
    Dim strScrID As String
    Dim strMsgID As String
    Dim strLang As String
    ''' <summary>
    ''' Failure flag: any step that sets it to "Y" makes the closing step of FnSetToDB roll the
    ''' whole transaction back instead of committing it.
    ''' </summary>
    Dim strTxnFlg As String
    Dim strSendToEdit As String
    Dim strAppTag As String
    Dim strOprtnType As String
    Dim StrPrdType As String
    Dim strMsgs As String
    Dim strTName As String
    Dim strPendingApp As String
    Dim strActualApp As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim StrtblNm As String
    Dim StrFldNm As String
    Dim strerrmsg1 As String
    Dim StrMsgParam As String
    Dim StrRptCode As String

    Dim objReports As New DAL_Reports.DAL_Report

    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim tranmode2 As Boolean

    ''' <summary>
    ''' Schema XML passed to FuncGetXMLString when the screen XML is parsed into dsDep and
    ''' ColnEntVar.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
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

    ''' <summary>
    ''' When non-empty, FnSetToDB also queues a pending record under this parent menu, and approval
    ''' clears it, alongside the record for this screen's own menu.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    ''' <summary>
    ''' Payload stored in the parent menu's pending record when FnSetToDB creates one.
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
    ''' Asks the sequence creator for the next value for a purpose and branch and returns the Value
    ''' column of the first row of the reply.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        Dim dsTmp As New DataSet
        Dim dsTmp1 As New DataSet
        Dim strCurSeqVal As String
        Try
            dsTmp = New DataSet
            dsTmp1 = New DataSet

            With objseq
                ' If the reply has no table or no rows, neither Return runs and the function
                ' yields Nothing, the VB default for an Object function.
                dsTmp = objTdll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID), "")
                If dsTmp.Tables.Count > 0 Then
                    If dsTmp.Tables(0).Rows.Count > 0 Then
                        strCurSeqVal = CStr(dsTmp.Tables(0).Rows(0).Item("Value"))
                        Return strCurSeqVal
                    End If
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Offers a candidate code to the sequence creator and returns either that candidate or the
    ''' value the creator substitutes for it.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Object
        'We need to check the incoming value & get the robust code which is existant & genuine & then insert same
        Try
            Dim dsTmp1 As New DataSet
            Dim dsTmp2 As New DataSet
            Dim vNxtCustVal As String
            dsTmp2 = objTdll.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            ' A Changed value other than "0" means the creator replaced the candidate: for
            ' example, candidate "105" with Changed "1" and Value "106" returns "106", while
            ' Changed "0" returns "105". An empty reply throws here, because row 0 is read
            ' directly.
            If dsTmp2.Tables(0).Rows(0).Item("Changed") <> "0" Then
                vNxtCustVal = CStr(dsTmp2.Tables(0).Rows(0).Item("Value"))
            Else
                vNxtCustVal = strCurVal
            End If
            Return vNxtCustVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for display according to the operation tag: M and V read the saved tax deduction
    ''' details by customer, U reads the pending unauthorised record, and N returns the form
    ''' unchanged.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim dsAccDtls As DataSet, dsInvDet As DataSet
        Dim dsHdrDtls As DataSet, dsHdrUnauth As DataSet, dsItemDtls As DataSet, dsItemUnqDet As DataSet
        Dim dtable As DataTable
        Dim strCurVal, strCheckStatus As Object
        Dim FnValue() As String, FnRet() As String
        Try
            ReDim FnValue(2)
            dsDep = New DataSet
            strTxnFlg = ""
            dsAccDtls = New DataSet
            dsHdrDtls = New DataSet
            dsHdrUnauth = New DataSet
            dsItemDtls = New DataSet
            dsItemUnqDet = New DataSet
            ' Parses the incoming XML with the screen schema into dsDep and ColnEntVar.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' Parses again into a fresh dsDep and sets strOperation, strOprBrID, strLang,
            ' strMnuId, strUniqueID and strPKID, all of which the connection call and the Select
            ' below depend on.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            'Load the Component variable with the current form values
            strCurVal = dsDep.Tables("CUS_tCusMst").Rows(0).Item("BrID") + "|" + dsDep.Tables("CUS_tCusMst").Rows(0).Item("CusID")
            strConn = objBConfg.GetCnStr
            ' The connection is keyed by strUniqueID, and the Finally block closes the same key on
            ' every path, including after an exception.
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strTxnFlg = "Y"
            ' Primary key of the pending record, which the U branch uses to look up that record.
            strPKID = dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Tags outside N, M, U and V reach the common return below with slot 0 left as
            ' Nothing, since only the N case sets it.
            Select Case strOperation
                Case "N"
                    FnValue(0) = "-1"
                Case "M"
                    Dim strBrID As Object
                    Dim strCusID As Object
                    strBrID = dsDep.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                    strCusID = dsDep.Tables("CUS_tCusMst").Rows(0).Item("CusID")
                    ' Parses without a schema before the saved details are looked up by the
                    ' customer id on the form.
                    Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, "")
                    dsItemDtls = objTdll.FnXMLToDS(objDal.FnCUS_sViewTaxDeductDetails(strUniqueID, strOprBrID, dsDep.Tables("CUS_tCusMst").Rows(0).Item("CusID")), "")
                    If dsItemDtls.Tables.Count > 0 Then
                        ' The first returned table is renamed and copied, because a DataTable that
                        ' already belongs to one DataSet cannot be added to another; the copy then
                        ' replaces the form's CUS_tCusMst table so the reply shows the saved
                        ' values.
                        dsItemDtls.Tables(0).TableName = "CUS_tCusMst"
                        dtable = dsItemDtls.Tables("CUS_tCusMst").Copy()
                        dsDep.Tables.Remove("CUS_tCusMst")
                        dsDep.Tables.Add(dtable)
                        ' Fills record status entries in ColnEntVar for the BrID|CusID key; the U
                        ' branch passes "N" where this branch passes "Y".
                        objBnkSys.FnReturnRecStatusEnt(strUniqueID, strLang, strMnuId, CStr(strCurVal), ColnEntVar, strOperation, strOprBrID, "Y", "N")
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Else
                        ' No saved details: status "0" with message P019, and slot 1 ends as the
                        ' rebuilt form XML carrying that message.
                        strLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                        strLclRet(1) = StrErrMsg
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If
                    Return strLclRet
                Case "U"
                    ' Slot 1 of the pending-record reply is XML whose first cell is itself the
                    ' stored screen XML, so it is parsed twice to reach the pending data.
                    strLclRet = objApprval.FnGETUnAuth(strUniqueID, strPKID)
                    dsHdrUnauth = objTdll.FnXMLToDS(strLclRet(1), "")
                    dsHdrDtls = objTdll.FnXMLToDS(dsHdrUnauth.Tables(0).Rows(0).Item(0), "")
                    objBnkSys.FnReturnRecStatusEnt(strUniqueID, strLang, strMnuId, CStr(strCurVal), ColnEntVar, strOperation, strOprBrID, "N", "N")
                    strLclRet(0) = "-1"
                    ' The reply is built from the pending data in dsHdrDtls, not from the form in
                    ' dsDep.
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsHdrDtls, StrErrMsg)
                    Return strLclRet
                Case "V"
                    Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, "")
                    ' Same lookup and table swap as the M branch, so M and V return identical
                    ' results.
                    dsItemDtls = objTdll.FnXMLToDS(objDal.FnCUS_sViewTaxDeductDetails(strUniqueID, strOprBrID, dsDep.Tables("CUS_tCusMst").Rows(0).Item("CusID")), "")
                    If dsItemDtls.Tables.Count > 0 Then
                        dsItemDtls.Tables(0).TableName = "CUS_tCusMst"
                        dtable = dsItemDtls.Tables("CUS_tCusMst").Copy()
                        dsDep.Tables.Remove("CUS_tCusMst")
                        dsDep.Tables.Add(dtable)
                        objBnkSys.FnReturnRecStatusEnt(strUniqueID, strLang, strMnuId, CStr(strCurVal), ColnEntVar, strOperation, strOprBrID, "Y", "N")
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Else
                        strLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTdll.FNReadResource("P019", strLang, "MSG"), "")
                        strLclRet(1) = StrErrMsg
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If
                    Return strLclRet
            End Select
            FnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return FnValue

        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Reads creator, menu, date time, language, operation tag, branch and screen from ColnEntVar
    ''' and builds the strUnqID connection key used by FnSetToDB.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, XMLSchema)
            strConn = objBConfg.GetCnStr
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strOprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = strCrtdBy & strMnuId & strCrtdDtTime
            ' Spaces are removed from the joined key: creator "AB", menu "M 12" and time "10 30"
            ' give "ABM121030".
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control's behaviour flags into TBLOMTASK: it updates the last row, or appends a
    ''' row first when IsNewDataRow is True.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        'This is used to add or change the values to the TaskGroup Table
        Try
            Dim MyDataRow As DataRow
            ' With an empty table and IsNewDataRow False this index is -1, and the row access
            ' below throws.
            Dim iRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                iRow = iRow + 1
                ' For example, with three rows iRow starts at 2, becomes 3, and since the count 3
                ' is not above 3 a new row is added and row 3 is written.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRow Then
                    MyDataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(MyDataRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(iRow).Item("CTLID") = CtlID
            ' A Char left at Nothing compares equal to ChrW(0), so an omitted flag, or ChrW(0)
            ' itself, is stored as an empty string.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("CLEARCTL") = ""
            End If
            ' VB string comparison treats Nothing and "" as equal, so an empty focus id is also
            ' stored as "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function
#Region "Actual DB Insert Function"
    ''' <summary>
    ''' Saves the screen according to the operation tag: NC captures new details, MC modifies, A
    ''' approves a pending record and R rejects one, each inside one transaction that spans the
    ''' detail table and the pending-record queue.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim strCurVal, strCurVal1 As String
        Dim FnArray() As String

        Dim strApprvlXML As String

        Dim strCurValParent As String
        Dim FnArray_ParentApprv() As String

        Dim strCurValRet As String

        Dim strUSERBRID As String
        Dim strCurUserBRID As String

        Dim strdsVal As String
        Dim intRows As Integer

        Try
            'Load the array variable to avoid error
            ReDim FnArray_ParentApprv(2)

            ' Must run first: it sets strOperation, strMnuId and strOprBrID and rebuilds dsDep
            ' from the XML.
            Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            ReDim FnArray(2)
            strTxnFlg = ""
            '****To Assign the value to easy variable ******************************
            FnAssgnEvToStr(strXml, ColnEntVar, dsDep)
            '****************************************************************
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' strXml is replaced by the normalised XML rebuilt from the parsed data, and the
            ' branches wrap this version for the DAL.
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            strConn = objBConfg.GetCnStr
            ' Opened under strUnqID; the Finally block closes the same key.
            Call objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Key "BrID|CusID" under which pending records are queued, approved, rejected and
            ' deleted.
            strCurVal = dsDep.Tables("CUS_tCusMst").Rows(0).Item("BrID") + "|" + dsDep.Tables("CUS_tCusMst").Rows(0).Item("CusID")

            ' No Case Else: any other tag returns Nothing from the function, though the Finally
            ' still closes the connection.
            Select Case strOperation
                Case "NC"
                    'This flag is set to insert a unique id in resp columns  in unauth table
                    StrDispFld = strCrtdBy

                    ' The whole dataset as XML becomes the payload of this menu's pending record,
                    ' which the A branch later unpacks.
                    strCurValParent = objTdll.FnDSToXML(dsDep)

                    strdsVal = strXml
                    ' The DAL receives the screen XML wrapped in a MAINTAG root element.
                    strdsVal = "<MAINTAG>" + strdsVal + "</MAINTAG>"

                    Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)

                    ' The details are written with tag NC; any status other than "-1" marks the
                    ' transaction as failed.
                    FnArray = objDal.FnCUS_sINSTaxDeductionDetls(strUnqID, strdsVal, strOperation)
                    If Not FnArray(0) = "-1" Then
                        strTxnFlg = "Y"
                    End If
                    ' A failed detail write skips queueing entirely and falls through to rollback.
                    If strTxnFlg = "Y" Then
                        'Detail insert failed, nothing is queued for approval
                    ElseIf Not _ParentMnuId = "" Then
                        FnArray = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strCurVal, strOprBrID)
                        If FnArray(0) = "0" Then
                            FnArray = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, _ParentXML)
                            ' For example, a parent insert returning "-1" followed by an own
                            ' insert returning "0" sets strCurValRet to "0", so both inserts and
                            ' the detail write are rolled back together.
                            If FnArray(0) = "-1" Then
                                FnArray = objApprval.FnInsertUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strCurValParent)
                                If Not FnArray(0) = "-1" Then
                                    strCurValRet = "0"
                                End If
                            Else
                                strCurValRet = "0"
                            End If
                        Else
                            FnArray = objApprval.FnInsertUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strCurValParent)
                            If Not FnArray(0) = "-1" Then
                                strCurValRet = "0"
                            End If
                        End If
                    Else
                        FnArray = objApprval.FnInsertUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strCurValParent)
                        If Not FnArray(0) = "-1" Then
                            strCurValRet = "0"
                        End If
                    End If
                    ' Turns any queue failure into the shared flag, so one test decides between
                    ' rollback and commit.
                    If strCurValRet = "0" Then strTxnFlg = "Y"
                    If strTxnFlg = "Y" Then
                        Call objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        Call objTxn.FuncCommitTransaction(strUnqID)
                        ' Message P006 is appended only when the transaction commits.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                    End If
                    ' Slot 0 still holds the status of the last call made; slot 1 is replaced with
                    ' the rebuilt form XML and messages.
                    FnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Return FnArray
                Case "MC"
                    StrDispFld = strCrtdBy
                    strdsVal = strXml
                    strdsVal = "<MAINTAG>" + strdsVal + "</MAINTAG>"
                    Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    ' When the approval check returns "0", the details are written at once with
                    ' tag A, the same tag the approval branch uses, and nothing is queued.
                    FnArray = objApprval.FnChkApprv(strUnqID, strMnuId)
                    If FnArray(0) = "0" Then
                        FnArray = objDal.FnCUS_sINSTaxDeductionDetls(strUnqID, strdsVal, "A")
                        If FnArray(0) = "0" Then strTxnFlg = "Y"
                    Else
                        strCurValParent = objTdll.FnDSToXML(dsDep)
                        ' Looks for an existing pending record for this menu and key; status "0"
                        ' leads to an insert, anything else to an update of that record.
                        FnArray_ParentApprv = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID)
                        ' A failed write here still lets the queue steps below run, but the flag
                        ' it sets makes the final step roll all of them back.
                        FnArray = objDal.FnCUS_sINSTaxDeductionDetls(strUnqID, strdsVal, strOperation)
                        If FnArray(0) = "0" Then
                            strTxnFlg = "Y"
                        End If
                        If FnArray_ParentApprv(0) = "0" Then
                            If Not _ParentMnuId = "" Then
                                FnArray = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strCurVal, strOprBrID)
                                If FnArray(0) = "0" Then
                                    FnArray = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, _ParentXML)
                                    If FnArray(0) = "0" Then strTxnFlg = "Y"
                                    If FnArray(0) = "-1" Then
                                        FnArray = objApprval.FnInsertUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strCurValParent)
                                        If FnArray(0) = "0" Then strTxnFlg = "Y"
                                    End If
                                Else
                                    FnArray = objApprval.FnInsertUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strCurValParent)
                                    If FnArray(0) = "0" Then strTxnFlg = "Y"
                                End If
                            Else
                                FnArray = objApprval.FnInsertUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strCurValParent)
                                If FnArray(0) = "0" Then strTxnFlg = "Y"
                            End If
                        Else
                            ' An existing pending record has its payload replaced with the current
                            ' dataset instead of a second record being added.
                            FnArray = objApprval.FnUpdateUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID, StrDispFld, strCurValParent, strCrtdBy, strCrtdDtTime)
                            If FnArray(0) = "0" Then strTxnFlg = "Y"
                        End If
                    End If
                        ' Success needs both the last status "-1" and no earlier failure; it
                        ' reports P001, otherwise E001 with status "0".
                        If FnArray(0) = "-1" And strTxnFlg <> "Y" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                            FnArray(1) = StrErrMsg
                            FnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            FnArray(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            FnArray(1) = StrErrMsg
                            FnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            FnArray(0) = "0"
                        End If
                        If strTxnFlg = "Y" Then
                            Call objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            Call objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        Return FnArray

                Case "A"
                    Dim dsApprovDt As DataSet, dsApprovDet As DataSet
                    Dim strRes() As String
                    Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    strMsgID = "E001"
                    ' Approval statuses: "1" applies the pending record, "2" reports P014 and
                    ' still commits, "3", "4" and "5" report P007, V040 and P008, and any status
                    ' other than "1" or "2" rolls back.
                    FnArray = objApprval.FnApprove(strUnqID, strMnuId, strCurVal, strOprBrID, strCrtdBy, strCrtdDtTime)
                    If Not FnArray(0) = "1" And Not FnArray(0) = "2" Then
                        strTxnFlg = "Y"
                    End If
                    If FnArray(0) = "1" Then
                        dsApprovDt = New DataSet
                        dsApprovDet = New DataSet
                        dsApprovDt = objTdll.FnXMLToDS(FnArray(1), "")
                        ' The pending payload is nested XML whose first cell holds the stored
                        ' dataset, the one saved by NC or MC.
                        dsApprovDet = objTdll.FnXMLToDS(dsApprovDt.Tables(0).Rows(0).Item(0), "")
                        ' dsDep is replaced by the pending data, so the values written and
                        ' returned are those that were queued, not the current form.
                        dsDep = dsApprovDet.Copy
                        strdsVal = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        strdsVal = "<MAINTAG>" + strdsVal + "</MAINTAG>"

                        ' The queued data are written with tag A; status "0" marks failure.
                        FnArray = objDal.FnCUS_sINSTaxDeductionDetls(strUnqID, strdsVal, strOperation)
                        If FnArray(0) = "0" Then
                            strTxnFlg = "Y"
                        End If

                        ' Removes this menu's pending record once the data are written; status "0"
                        ' marks failure.
                        FnArray = objApprval.FnDeleteUnAuth(strUnqID, strMnuId, strCurVal, strOprBrID)
                        If FnArray(0) = "0" Then
                            strTxnFlg = "Y"
                        End If
                        ' On full success the message becomes P003, and with a parent menu the
                        ' parent approval routine runs and the parent's pending record is deleted;
                        ' their results do not affect the status or the commit.
                        If FnArray(0) = "-1" And strTxnFlg <> "Y" Then
                            strMsgID = "P003"
                            Dim strScrID As Object
                            strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                            If Not (ParentMnuId = "") Then
                                strRes = objDal.Fn_SAM_sParentApprvl(strUnqID, _ParentMnuId, strCurVal, strOprBrID)
                                objApprval.FnDeleteUnAuth(strUnqID, _ParentMnuId, strCurVal, strOprBrID)
                            End If

                        Else
                            ' Any failure reports status "0", with the E001 message set before the
                            ' approval call.
                            FnArray(0) = "0"
                        End If
                    ElseIf FnArray(0) = "2" Then
                        strMsgID = "P014"
                        ' Status "2" is returned as "-1" even though no data were written.
                        FnArray(0) = "-1"
                    ElseIf FnArray(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf FnArray(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf FnArray(0) = "5" Then
                        strMsgID = "P008"
                    End If
                    ' The message chosen by the approval status is appended; for "3", "4" and "5",
                    ' slot 0 keeps that raw status code.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")
                    If strTxnFlg = "Y" Then
                        Call objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        Call objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    FnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Return FnArray
                Case "R"
                    strdsVal = strXml
                    strdsVal = "<MAINTAG>" + strdsVal + "</MAINTAG>"
                    Call objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.RepeatableRead)
                    ' Rejection of the pending record comes first; status "0" marks failure.
                    FnArray = objApprval.FnReject(strUnqID, strMnuId, strCurVal, strOprBrID)
                    If FnArray(0) = "0" Then
                        strTxnFlg = "Y"
                    End If
                    ' The details are written with tag R whatever the rejection returned; the
                    ' shared flag still forces a rollback if either step failed.
                    FnArray = objDal.FnCUS_sINSTaxDeductionDetls(strUnqID, strdsVal, strOperation)
                    If FnArray(0) = "0" Then
                        strTxnFlg = "Y"
                    End If
                    ' Success reports P004 with status "-1"; otherwise E001 with status "0".
                    If FnArray(0) = "-1" And strTxnFlg <> "Y" Then

                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                        FnArray(1) = StrErrMsg
                        FnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        FnArray(1) = StrErrMsg
                        FnArray(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        FnArray(0) = "0"
                    End If
                    If strTxnFlg = "Y" Then
                        Call objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        Call objTxn.FuncCommitTransaction(strUnqID)
                    End If

                    Return FnArray
            End Select
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region "Deletion Of Records"

    ''' <summary>
    ''' Deletes the pending records for this menu under a key taken from SAM_tMultiTransactions, and
    ''' commits only when that deletion reports "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim strdsVal As String
        Dim FnArray() As String
        Dim FnArray_Aprv() As String
        Dim FnValue() As String
        Dim strCurVal As String, strScrKeyValue As String
        Try
            ReDim FnArray(2)
            ReDim FnArray_Aprv(2)
            ReDim FnValue(2)
            Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            strdsVal = strXml
            strdsVal = "<MAINTAG>" + strdsVal + "</MAINTAG>"
            ' Key "BusnDt|InsgrpID" from the first row of SAM_tMultiTransactions; the parsed XML
            ' must carry that table with a row, or this line throws.
            strCurVal = dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt") + "|" + dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID")
            strConn = objBConfg.GetCnStr
            Call objTxn.FuncCreateConnection(strUniqueID, strConn)
            Call objTxn.FuncBeginTransaction(strUniqueID, DAComCon.UdtTransactionLevel.RepeatableRead)
            strTxnFlg = ""
            ' Pending records are deleted only when the approval check returns "-1"; otherwise the
            ' result slots stay Nothing, so the test below fails and the transaction rolls back.
            FnArray = objApprval.FnChkApprv(strUniqueID, strMnuId)
            If FnArray(0) = "-1" Then
                FnArray_Aprv = objApprval.FnDelUnAuthRecs(strUniqueID, strMnuId, strCurVal, strLang)
                    If FnArray_Aprv(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTdll.FNReadResource("P002", strLang, "MSG"), "")
                        FnArray_Aprv(1) = StrErrMsg
                    Else
                        ' On failure the message text comes from the deletion call's own slot 1,
                        ' and the status is forced to "0".
                        StrErrMsg = FnArray_Aprv(1)
                        FnArray_Aprv(0) = "0"
                    End If
            End If
            ' Commit happens only on a "-1" deletion status; every other outcome, including the
            ' skipped deletion, rolls back.
            If FnArray_Aprv(0) = "-1" Then
                Call objTxn.FuncCommitTransaction(strUniqueID)
            Else
                Call objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            FnArray_Aprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            FnValue(0) = FnArray_Aprv(0)
            FnValue(1) = FnArray_Aprv(1)
            Return FnValue
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function



#End Region

#Region "Screen Change Function"

    ''' <summary>
    ''' Returns list items for a dropdown as dataset XML, with the stored query's parameters chosen
    ''' by purpose.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Parameter As Collection = New Collection
            Dim ParamVal As Collection = New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Sets the key as menu + user + date time, the same order FnAsgnXMLToStrVar uses, and
            ' passes it to the list call.
            strUniqueID = strMnuId & strUserID & strLogDt

            Select Case strPurpose
                ' BSOPR sends the menu id, branch id and an empty operator id, pairing values and
                ' parameter names by position in the two collections.
                Case "BSOPR"
                    ParamVal.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    ParamVal.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    ParamVal.Add("")
                    Parameter.Add("@p_MnuID")
                    Parameter.Add("@p_BrID")
                    Parameter.Add("@p_OprID")
                ' CY adds no parameters, so both collections reach the list call empty.
                Case "CY"

            End Select
            ' The component is initialised before each list call.
            objBnkSys.FuncInitComp()
            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, ParamVal, Parameter)
            Return objTdll.FnDSToXML(dsDep)

        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Page Initialization"

    ''' <summary>
    ''' Prepares a new form by setting the branch of the customer header row to the user's branch
    ''' from the event data; the parsed XML must contain a CUS_tCusMst row, or the assignment
    ''' throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim FnValue() As String
        Try
            ReDim FnValue(2)
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            dsDep.Tables("CUS_tCusMst").Rows(0).Item("BrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            FnValue(0) = "-1"
            FnValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return FnValue
        Catch
            Throw
        End Try
    End Function
#End Region


#Region "Call from UI Events"


    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()

    End Function

#End Region

#Region "XML Assign to Var Function"

    ''' <summary>
    ''' Parses the screen XML, rewrites both ByRef arguments and sets the context fields; the
    ''' caller's dataset is replaced, not refilled, and its XML becomes the normalised rebuilt form.
    ''' </summary>
    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrID")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                ' The operation tag read here drives the Select in FnFetchFrmDB and FnSetToDB.
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evDateTime")
                strCyID = .FnRtnEntColValue(Coln, "evBrCyID")
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
            End With

            ' Connection key menu + user + date time, so calls for one menu by one user at one
            ' event time share a key.
            strUniqueID = strMnuId & strUserID & strLogDt
            ' The parsed data must contain a TBLCONTROLDEF row, or this line throws and the error
            ' is rethrown to the caller.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch
            Throw
        End Try

    End Function

#End Region


End Class

End Namespace
'END OF OM_Cus_TaxDeduction
