' Serves an employee-career and customer screen on the server. Each entry point unpacks a screen
' XML message into event values and DataSets, opens a connection keyed by strUnqID, and acts on
' the operation tag or control name. It answers with a string array: element 0 is a status ("-1"
' for success) and element 1 is the reply XML, which carries the messages gathered in strerrmsg.
' Writes run in one transaction per call and commit only while StrCommitFld stays "-1". Fntask,
' FntaskMember and FnTaskGroup fill a TBLOMTASK table of control states for the screen.
Imports System.Data
Imports System.Collections.ObjectModel
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace OM_CustInfo
''' <summary>
''' Request data lives in instance fields that each entry point refills. An instance therefore
''' serves one call at a time, and any field a call does not refill, such as strRet(0), keeps what
''' an earlier call left in it.
''' </summary>
Public Class OM_EmpCareer
#Region "Global Declarations"
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New WELNONO.BL_CustInfo.clsBl_EmpCareer
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objdal As New WELNONO.DAL_CustInfo.clsDAL_EmpCareer
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Holds the event values (evUsrId, evMnuId, evDateTime, evOprtnTag and others) that
    ''' FuncGetXMLString unpacks from the screen XML. FnRtnEntColValue reads them by name,
    ''' FnChngEntColValues can change one, and every reply is serialized from this same collection.
    ''' </summary>
    Dim ColnEntVar() As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' _ScrXmlSchema goes to every FuncGetXMLString parse, and _ScrXmlCaption to the caption
    ''' lookups for messages. Both are set only through the public properties, so the caller must
    ''' set them before invoking an entry point.
    ''' </summary>
    Dim _ParentMnuId, _ScrXmlSchema, _ParentXML, strScrChangXML, _ScrXmlCaption, _ParentScrId As String
    ''' <summary>
    ''' Shared DataSets. ds is filled from the request by FnAssgnEvToStr. dsRtn comes from a second
    ''' parse and is the source of most replies. dssupd and dsnew hold the approval payload, and
    ''' dsAddRef and dsAdd hold the address grid during approval.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' strUnqID keys the connection, the transaction and every DAL call. strOPRTN is the operation
    ''' tag that picks a branch. strScrMnVal is "branch|employee" and finds draft and pending
    ''' records. StrCommitFld is "-1" while every step of a write succeeds and "0" once any step
    ''' fails.
    ''' </summary>
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strchecksum, _
    StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN, strUnqID, strScrMnVal, strMsgID, _
    StrFldNm, StrtblNm, mode, strconn, strPrdId, StrDispFld, strCusId, StrMsgParam, strscreenxml, StrOprBrId, strtxnflag, strScrID As String
    ''' <summary>
    ''' Status/payload pairs declared with upper bound 2: element 0 is the status code and element 1
    ''' a message or XML. strLclRet and strAppRet are replaced wholesale by whatever arrays the DAL
    ''' calls return.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti, IntVald As Integer
    Dim tranmode1, tranmode2 As Boolean
#End Region

    ''' <summary>
    ''' Parses the request twice: first through FnAssgnEvToStr for the event fields and strUnqID,
    ''' then into dsRtn. It opens and at once closes a connection under strUnqID. The status it
    ''' returns is "-1" on every path, with dsRtn and the current messages serialized back.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsstr As New DataSet
            Dim arrstrInit(2) As String
            dsstr.DataSetName = "DETAIL"
            ' Must come first because it sets strUnqID and strconn, which the connection calls
            ' below need.
            FnAssgnEvToStr(strXml, ColnEntVar, dsstr)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            arrstrInit(0) = "-1"
            arrstrInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return arrstrInit
        Catch
            Throw
        Finally
        End Try
    End Function

    Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

    Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses strXML into DS and the event collection, reads the connection string from
    ''' configuration, and copies the event values into fields. It reads and writes the ColnEntVar
    ''' field directly; the callers pass that same field as Coln. The function assigns no return
    ''' value.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The unique ID joins user, menu and date-time, then removes spaces: user "U1", menu
            ' "M5" and time "10 30" give "U1M51030". Every connection, transaction and DAL call in
            ' the class uses this key, so two calls with the same user, menu and time share it.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Persists the screen according to strOPRTN. NC/GC insert and MC update the career record
    ''' directly, NF and GF save a new or existing draft, A approves a pending record and R rejects
    ''' one. Each branch opens a read-committed transaction and keeps strtxnflag at "Y" until it
    ''' commits or rolls back. Status "-1" is reported only on commit. NC, GC and MC return from
    ''' inside their branch; the others fall through to the common reply built from dsRtn.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim i, j, k, Count, PurCount, intChldCount As Integer
            Dim dsLclAdds, dsAppAdds, dsAdds, dsLcl As New DataSet
            Dim strType, strAddsXml, strNewCusID, strShortName, strShrtName, strCusBrchID, StrCreMode, strAutoNum, strCusId, strDesgType As String
            Dim arrstrNewCustID() As String
            StrCreMode = "0"
            ' StrCommitFld starts at "-1" and this method only ever sets it to "0" afterwards.
            ' Each branch's commit decision reads it, so a single failed step rolls back the whole
            ' call.
            StrCommitFld = "-1"
            Dim strArrDatas() As String
            Dim PkArrstr() As String
            Dim DRWGen, DrwAddresbk, DRWEmpExp As DataRow
            ' Fills ds and the event fields first. strOPRTN, strUnqID and strconn used below come
            ' from here, while the next parse into dsRtn supplies the record keys.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Row 0 of TBLCONTROL must hold BranchId and EmpNo, and row 0 of TBLCONTROLDEF must
            ' hold HDU_PK_ID, or these reads throw. strScrMnVal joins the first two with "|":
            ' branch "12" and employee "E7" give "12|E7".
            StrBrId = CStr(dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId"))
            strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            ' The name of dsRtn's first table, used in the approval branch to read the CusID
            ' caption for message P010.
            strTblName = dsRtn.Tables(0).TableName
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' NC and GC insert the career data: the whole dsRtn is serialized as XML and sent with
            ' the branch and employee keys. A "-1" from the DAL commits and appends P020; any
            ' other result rolls back with the P006 text. The reply is returned here, before the
            ' common code at the end.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")

                Dim xmlDS As String = objTDll.FnDSToXML(dsRtn)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' While strtxnflag is "Y", the Finally block rolls back if an exception escapes.
                ' It is reset to "N" after commit or rollback so the Finally block does not roll
                ' back a second time.
                strtxnflag = "Y"
                strLclRet = objdal.FnInsCareer(strUnqID, StrBrId, strCusId, xmlDS)

                If strLclRet(0) = "-1" Then
                    strRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                strtxnflag = "N"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRet
            ElseIf strOPRTN = "MC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                Dim xmlDS As String = objTDll.FnDSToXML(dsRtn)

                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strLclRet = objdal.FnUpdateCareer(strUnqID, StrBrId, strCusId, xmlDS)

                If strLclRet(0) = "-1" Then
                    strRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                strtxnflag = "N"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRet
            ElseIf strOPRTN = "NF" Then
                'Confirm New Draft
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' NF stores the serialized dsRtn as a new draft keyed by menu, screen value and
                ' operating branch, with StrDispFld as its display text. It appends P005 on
                ' success and E001 on failure.
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                    strRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    strRet(0) = "0"
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            ElseIf strOPRTN = "GF" Then
                'Confirm Saved Draft
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' GF updates the draft whose key came from HDU_PK_ID. It serializes ds from
                ' FnAssgnEvToStr rather than dsRtn, then commits with P005 on "-1" or rolls back
                ' with E001.
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(ds)
                strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                    strRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    strRet(0) = "0"
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            ElseIf strOPRTN = "A" Then
                ' Approve


                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' FnApprove reports an outcome code in element 0 and, for "1", the pending record
                ' in element 1. "1" is processed in full below. "2" leaves StrCommitFld alone and
                ' commits with P014. "3" and "5" roll back with P007 or P008. "4" runs the
                ' child-approval checks.
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                If strAppRet(0) = "1" Then
                    Dim dsCUS_tCusMst As New DataSet
                    Dim strCusAddXml As String

                    ' strAppRet(1) parses to a one-row table whose first cell holds the pending
                    ' record's own XML. That inner XML is copied into dsnew; the other cells of
                    ' the row are applied to it next.
                    dssupd = objTDll.FnXMLToDS(strAppRet(1))
                    dsCUS_tCusMst = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0))
                    dsnew = dsCUS_tCusMst.Copy()
                    Dim strCusGenGrdInAttr, strCusContGrdInAttr, strCusMemTypeGrdInAttr As Object
                    ' Starts at 1 to skip the cell that holds the record XML. Every other column
                    ' of dssupd's row is added to, or overwritten on, all rows of CUS_tCusMst;
                    ' FnAssignToDSApp skips empty values.
                    For k = 1 To ((dssupd.Tables(0).Columns.Count) - 1)
                        FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0).Item(k), "CUS_tCusMst")
                    Next
                    ' Detail_GrdXml holds grid rows as attribute-format XML. A non-empty grid with
                    ' at least one row is converted to element format and reparsed so its table
                    ' can be renamed ITEMDET. Each grid row is then stamped with the same dssupd
                    ' columns, and the grid is written back in attribute format.
                    strCusGenGrdInAttr = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                    If strCusGenGrdInAttr <> "" Then
                        dsLclAdds = objTDll.FnXMLToDS(strCusGenGrdInAttr)
                        If dsLclAdds.Tables.Count > 0 Then
                            If dsLclAdds.Tables(0).Rows.Count > 0 Then
                                strCusGenGrdInAttr = objTDll.FnXMLInEltFrmt(dsLclAdds)
                                dsLclAdds = objTDll.FnXMLToDS(strCusGenGrdInAttr)
                                dsLclAdds.Tables(0).TableName = "ITEMDET"
                                For k = 1 To ((dssupd.Tables(0).Columns.Count) - 1)
                                    FnAssignToDSApp(dsLclAdds, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0).Item(k), "ITEMDET")
                                Next
                                dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsLclAdds)
                            End If
                        End If
                    End If
                    ' The same round trip for the Description_GrdXml grid of CUS_tMemTypes, run
                    ' whenever that text is non-empty.
                    strCusMemTypeGrdInAttr = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                    If strCusMemTypeGrdInAttr <> "" Then
                        dsAppAdds = objTDll.FnXMLToDS(strCusMemTypeGrdInAttr)
                        strCusMemTypeGrdInAttr = objTDll.FnXMLInEltFrmt(dsAppAdds)
                        dsAppAdds = objTDll.FnXMLToDS(strCusMemTypeGrdInAttr)
                        dsAppAdds.Tables(0).TableName = "ITEMDET"
                        For k = 1 To ((dssupd.Tables(0).Columns.Count) - 1)
                            FnAssignToDSApp(dsAppAdds, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0).Item(k), "ITEMDET")
                        Next
                        dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppAdds)
                    End If
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim strNewCusCtrlAuto As String = "N"
                    Dim strAccsSetupAuto As String = "Y"
                    Dim strAutoNumGen As Object
                    Dim i1 As Integer
                    ' CusId is read from dsRtn's first table, which must have that column. It is
                    ' compared below with the ID built from ShrType, branch, constitution type,
                    ' creation mode and AutoNum.
                    strCusId = dsRtn.Tables(0).Rows(0).Item("CusId")
                    Dim strParam, strCusDeclAuto, strTrnst, strConstTy, strBrCode, strShrCusIdAuto As String
                    strAutoNum = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                    ' The ConstType of the constitution code picks the designation letter:
                    ' "Individual" gives "I", "Institution" gives "N", and any other value gives
                    ' "T". The lookup must return at least one row or the read throws.
                    dsLcl = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, CStr(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode"))))
                    strConstTy = CStr(dsLcl.Tables(0).Rows(0).Item("ConstType"))
                    If strConstTy = "Individual" Then
                        strDesgType = "I"
                    ElseIf strConstTy = "Institution" Then
                        strDesgType = "N"
                    Else
                        strDesgType = "T"
                    End If
                    ' Left-pads the branch to three characters: "5" becomes "005" and "12" becomes
                    ' "012"; three or more characters stay as they are. This changes the StrBrId
                    ' field, which FnChkChildApproval later overwrites from ds.
                    If Len(StrBrId) <= 1 Then
                        StrBrId = "00" & StrBrId
                    ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                        StrBrId = "0" & StrBrId
                    End If
                    ' ShrType gives the prefix. ASREP or ASINST in any letter case give "A",
                    ' exactly "BS" gives "B", and anything else gives "N".
                    strShortName = CStr(dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType"))
                    If UCase(strShortName) = "ASREP" Or UCase(strShortName) = "ASINST" Then
                        strShortName = "A"
                    ElseIf strShortName = "BS" Then
                        strShortName = "B"
                    Else
                        strShortName = "N"
                    End If
                    ' ShrType "ASREP", branch "5", ConstType "Individual", StrCreMode "0" and
                    ' AutoNum "123" give "A" & "005" & "I" & "0" & "123" = "A005I0123".
                    strNewCusID = strShortName & StrBrId & strDesgType & StrCreMode & strAutoNum
                    'Check if the Customer ID is changed
                    If Not (strCusId.Trim = strNewCusID.Trim) Then
                        dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = strNewCusID.Trim
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strNewCusID)
                    End If
                    ' ChargeID holds the charge IDs joined by "|". When any are present, the
                    ' approving user and date-time are stamped on every CUS_tAcctCharges row of
                    ' dsnew.
                    SelectedItems = CStr(dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID"))
                    If SelectedItems <> "" Then
                        FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                        FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                    End If
                    'Chk for Child approval pending
                    strLclRet = New String() {"-1", "", ""}
                    ' strLclRet is seeded with "-1", so it stays a success unless
                    ' FnChkChildApproval finds errors; then element 0 becomes "0" and element 1
                    ' the message text. The call also refreshes the StrBrId and strPrdId fields
                    ' from ds.
                    FnChkChildApproval(strUnqID, ds, strLclRet)
                    'End of child approval pending check

                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    ' A child error ends the approval. The message text becomes strerrmsg, element
                    ' 1 is replaced by the reply XML, the transaction rolls back, and strLclRet is
                    ' returned with status "0".
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        Return strLclRet
                    End If

                    If strLclRet(0) = "-1" Then
                        ' Removes the pending record keyed by menu, screen value and branch. A
                        ' failure marks the call for rollback and also skips the address step,
                        ' because strLclRet(0) is then no longer "-1".
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If

                    If strLclRet(0) = "-1" Then


                        'Populating of Grid
                        dsAdds = dsnew.Copy
                        ' Column 0 of dsnew's TBLCONTROL holds the address grid XML. An empty
                        ' value skips the address write entirely.
                        strAddsXml = CStr(dsAdds.Tables("TBLCONTROL").Rows(0).Item(0))
                        If strAddsXml <> "" Then
                            dsAddRef = objTDll.FnXMLToDS(strAddsXml)
                            strAddsXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strAddsXml)
                            'Populating grid data
                            dsAdd = New DataSet
                            dsAdd.Tables.Add("ITEMDET")
                            ' dsAdd keeps a single ITEMDET row that is reused: each grid row
                            ' overwrites it column by column and is serialized. FnAssignAddsToDS
                            ' then turns it into one address record with purpose "CUS", key
                            ' strCusId and sub-ID "1".
                            dradd = dsAdd.Tables("ITEMDET").NewRow
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)

                            stradd = ""
                            For i1 = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    ' Columns are created only for the first grid row. Later rows
                                    ' reuse them by position, so every grid row must share the
                                    ' first row's column layout.
                                    If i1 = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                    End If

                                    dsAdd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(i1).Item(j)
                                Next
                                ' The dssupd columns are added once, after the grid columns. Later
                                ' iterations overwrite only the grid columns by index, so these
                                ' values carry over to every address.
                                If i1 = 0 Then
                                    For k = 1 To ((dssupd.Tables(0).Columns.Count) - 1)
                                        FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(k).ToString, dssupd.Tables(0).Rows(0).Item(k), "ITEMDET")
                                    Next
                                End If

                                strAddsXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                strCusAddXml = FnAssignAddsToDS("CUS", strCusId, "1", strAddsXml, strCrtdDtTime, strCrtdBy, strOPRTN)
                                stradd = stradd & strCusAddXml
                            Next i1
                            ' Each fragment arrives wrapped in its own NewDataSet root; stripping
                            ' every root and wrapping once merges them. "<NewDataSet><ITEMDET
                            ' a/></NewDataSet><NewDataSet><ITEMDET b/></NewDataSet>" becomes
                            ' "<NewDataSet><ITEMDET a/><ITEMDET b/></NewDataSet>".
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                            ' All addresses are written in one call inside the open transaction.
                            ' Any status other than "-1" rolls the whole approval back.
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                            If StrAddRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                    End If
                    ' P003 on full success, E001 otherwise; the commit decision below still
                    ' follows StrCommitFld.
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
                    ' Outcome "4": FnCheckChildApprvl receives the current reply XML,
                    ' AllowOverride and the caption. Its result then passes through
                    ' FnChkChildApproval, which only ever sets the status to "0" and can add
                    ' further errors.
                    strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                    'Chk for child approval pending 
                    FnChkChildApproval(strUnqID, ds, strLclRet)
                    'end of child approval pending check
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' On any failure the branch rolls back and returns at once, with status "0"
                    ' and the reply XML built from the child messages.
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        strRet(0) = "0"
                        StrCommitFld = "0"
                        strRet(1) = strLclRet(1)
                        Return strRet
                    End If
                    If strLclRet(0) = "-1" Then
                        ' With no child errors the pending record is deleted and V040 is chosen
                        ' even if the delete fails; the commit decision still follows
                        ' StrCommitFld.
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        strMsgID = "V040"
                    End If
                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"
                    StrCommitFld = "0"
                End If
                ' The chosen code's text is read by FNReadResource in strlang and appended as a
                ' Process message.
                If strMsgID = "" Then
                    strerrmsg = strerrmsg
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"))
                End If
                ' Single commit point for the approval outcomes: commits with status "-1" while
                ' StrCommitFld is "-1", and otherwise rolls back with "0".
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                    strRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                    strRet(0) = "0"
                End If
            ElseIf strOPRTN = "R" Then
                'Reject
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"

                ' R: when FnReject returns "-1", StrCommitFld is still "-1", so the call commits
                ' with P004. Any other code is passed back as the status, with E001 and a
                ' rollback.
                Dim strRtn As String() = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                If strRtn(0) = "-1" Then
                    Dim strAdt As String = "R"
                    Dim strPrcFlag As String = "N"
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                        strRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                        strRet(0) = "0"
                    End If
                Else
                    StrCommitFld = "0"
                    strRet(0) = strRtn(0)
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
            ' Common reply for NF, GF, A, R and any other tag, built from dsRtn with the
            ' accumulated messages. A tag that matches no branch leaves strRet(0) as the last call
            ' set it.
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only when an exception left a transaction open (strtxnflag "Y"). The
            ' connection is closed on every path, including the early returns.
            If strtxnflag = "Y" Then objtxn.FuncRollbackTransaction(strUnqID)
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Calls FnCusChkBOChildApproval with evBusnsDt, BrID from CUS_tCusMst, and PrdID and AcctID
    ''' from CUS_tShrAcctMst of the given ds. Results travel back through the ByRef strLclRet: on
    ''' errors, element 0 becomes "0" and element 1 the message text.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dsret As DataSet
            Dim Count, rowCount As Integer
            Dim strAcctID, strBusnsDt, strmsg As String
            Dim ErrRetval(2) As String
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Overwrites the class-wide StrBrId and strPrdId, which the caller's later steps then
            ' use.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            ErrRetval = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strBusnsDt)
            ' A failure message already in strLclRet becomes the base, so new errors are appended
            ' after it rather than replacing it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsret = New DataSet

            ' Only status "0" carries errors. Its XML has one row per error with ERRORNO and
            ' VALUE. Each ERRORNO's text is read in strlang, VALUE fills its parameters, and the
            ' result is appended as an ERROR message. Any other status leaves strLclRet as it was.
            If ErrRetval(0) = "0" Then
                dsret = objTDll.FnXMLToDS(ErrRetval(1))
                Count = dsret.Tables(0).Rows.Count - 1
                For rowCount = 0 To Count
                    strLclRet(0) = ErrRetval(0)
                    strerrmsg1 = objTDll.FNReadResource(dsret.Tables(0).Rows(rowCount).Item("ERRORNO"), strlang, "MSG")
                    strmsg = clsXMLMessage.FnAssgnMsgParam(dsret.Tables(0).Rows(rowCount).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsret.Tables(0).Rows(rowCount).Item("ERRORNO"), "ERROR", strmsg)
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Loads data for display. For M and V it fetches the employee's previous-work rows into the
    ''' GrdExp_GrdXml grid and replies from ds. For N it queries a branch description. Every other
    ''' tag gets only the common reply from dsRtn, with evTaskName set to "ChkLstBoxLoad".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim dtTbl As DataTable
            Dim PKCount, RtnCount As Integer
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId")
            strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Or strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' "-1" means previous-work rows were found, "0" means none. Any other code is
                ' reported as a failure with code "0".
                strLclRet = objdal.FnEmpPrvExp(strUnqID, strCusId)
                If strLclRet(0) = "-1" Then
                    Dim dsdel As New DataSet
                    Dim drw As DataRow

                    ' The DAL rows are copied into a table named ITEMDET inside a DataSet named
                    ' NewDataSet and serialized in attribute format, the same layout the other
                    ' grid fields use. ds's TBLCONTROL must already have a GrdExp_GrdXml column
                    ' for the assignment below.
                    dsdel = objTDll.FnXMLToDS(strLclRet(1))
                    dtTbl = New DataTable("TBLCONTROL")
                    dtTbl = New DataTable()

                    dtTbl.Columns.Add("GrdExp_GrdXml", Type.GetType("System.String"))
                    drw = dtTbl.NewRow()
                    dtTbl.Rows.Add(drw)

                    Dim dtExp As New DataTable
                    Dim ds1 As New DataSet
                    Dim StrAttrXml As String

                    dtExp = dsdel.Tables(0).Copy
                    ds1.Tables.Add(dtExp)
                    ds1.Tables(0).TableName = "ITEMDET"
                    ds1.DataSetName = "NewDataSet"
                    dtTbl.Rows(0).Item("GrdExp_GrdXml") = objTDll.FnXMLInAttrFrmt(ds1)
                    ds.Tables("TBLCONTROL").Rows(0).Item("GrdExp_GrdXml") = objTDll.FnXMLInAttrFrmt(ds1)
                    ' The one-row table holding the same grid XML is added to ds as well, so the
                    ' reply built from ds carries it.
                    ds.Tables.Add(dtTbl)
                End If
                ' No rows: validation message V017 is appended and status "1" is returned, with
                ' the reply built from ds.
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
                If strLclRet(0) <> "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    strLclRet(0) = "0"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
                ' Success replies from ds rather than dsRtn, because ds now carries the grid XML.
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return strLclRet


            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                Dim DescFld As String = "LVID"
                ' N sets strRet(0) to "-1" only when the branch lookup succeeds.
                RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                If RetDesc(0) = "-1" Then
                    strRet(0) = "-1"
                End If

            ElseIf strOPRTN = "G" Then
            ElseIf strOPRTN = "U" Then
            ElseIf strOPRTN = "H" Then
            End If
            ' Changes the evTaskName event value before serialization, so every reply built here
            ' carries task "ChkLstBoxLoad".
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Deletes a customer master record and its pending records in one transaction. If
    ''' FnCusMstAppChk returns "-1", FnCusChkChildexist must pass first; otherwise the deletes run
    ''' at once. The caller gets "-1" when the transaction committed and "0" when it rolled back,
    ''' with element 1 the reply from whichever branch ran.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim uniq As Boolean
        Try
            Dim arrstrAppErr(2) As String
            Dim strErr, strChk As String
            Dim arrstrErr(2) As String
            arrstrAppErr(0) = "-1"
            arrstrErr(0) = "-1"
            Dim dsErr As New DataSet
            Dim ErrCnt As Integer
            Dim ErrVal As String = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Keys come from ds's first table (BrId, CusID), unlike the other entry points, which
            ' read TBLCONTROL. strScrMnVal "branch|customer" is written into TBLCONTROL together
            ' with the menu ID, and MemLName becomes StrDispFld.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strCusId = ds.Tables(0).Rows(0).Item("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = (ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID"))
            strTblName = ds.Tables(0).TableName

            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            StrDispFld = CStr(ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName"))

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' strXml is replaced by ds serialized after this parse; that text is what FnDelCusMst
            ' receives.
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' uniq marks an open transaction. It stays true until commit or rollback, so the
            ' Finally block rolls back only when an exception interrupts.
            uniq = True
            ErrVal = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            ' Each child-record error row (ERRORNO, VALUE) becomes a VALIDATION message. If
            ' FnCusChkChildexist fails but its XML has no rows, element 1 keeps the DAL's own XML
            ' as the reply.
            If ErrVal = "-1" Then
                arrstrAppErr = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                If arrstrAppErr(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If arrstrAppErr(0) <> "-1" Then
                    dsErr = objTDll.FnXMLToDS(arrstrAppErr(1))
                    For IntVald = 0 To dsErr.Tables(0).Rows.Count - 1
                        strErr = objTDll.FNReadResource(dsErr.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        strChk = clsXMLMessage.FnAssgnMsgParam(dsErr.Tables(0).Rows(IntVald).Item("VALUE"), strErr)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsErr.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strChk)
                        arrstrAppErr(0) = "0"
                        arrstrAppErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' FnDelUnAuthRecs must succeed before FnDelCusMst runs. A FnDelCusMst failure
                    ' replaces strerrmsg with its own text, while a FnDelUnAuthRecs failure
                    ' appends E001.
                    arrstrAppErr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If arrstrAppErr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If arrstrAppErr(0) = "-1" Then
                        arrstrAppErr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If arrstrAppErr(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If arrstrAppErr(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            arrstrAppErr(0) = "-1"
                            arrstrAppErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = arrstrAppErr(1)
                            arrstrAppErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        arrstrAppErr(0) = "1"
                        arrstrAppErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                ' The same delete sequence, without the child-record check.
                arrstrAppErr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If arrstrAppErr(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If arrstrAppErr(0) = "-1" Then
                    arrstrAppErr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If arrstrAppErr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If arrstrAppErr(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                        arrstrAppErr(0) = "-1"
                        arrstrAppErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = arrstrAppErr(1)
                        arrstrAppErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    arrstrAppErr(0) = "1"
                    arrstrAppErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If
            ' The status comes only from StrCommitFld. The codes set inside the branches are not
            ' returned; only their reply XML is.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                uniq = False
                arrstrErr(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                uniq = False
                arrstrErr(0) = "0"
            End If
            arrstrErr(1) = arrstrAppErr(1)
            Return arrstrErr
        Catch
            Throw
        Finally
            If uniq = True Then objtxn.FuncRollbackTransaction(strUnqID)
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim arrClms As New Collection
            Dim colValue As New Collection
            Dim dsRtnList As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) = True Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If

                End If
                arrClms.Add("@P_PrdID")
                colValue.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colValue, arrClms)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Handles a field event from the screen, chosen by ctrlname. TXTConstCode validates the
    ''' constitution code, CBOCustomerType redraws for the customer type, and TXTPrdID validates the
    ''' product and loads its share type and charges. Each path refreshes the TBLOMTASK control
    ''' states in dsRtn. A failed validation appends V002 with the field's caption and sets status
    ''' "0". The reply is always built from dsRtn.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim dsout, dsRet As DataSet
            Dim arrstrRes(2) As String
            Dim strCons, strConsMsg, strPrdMsg, strTooltip, strConstId, strShrTyp, strConstype As String
            dsout = New DataSet
            ' Status starts at "-1" and changes only when a check fails; the TXTPrdID path
            ' replaces the whole array with the DAL's result.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' dsRtn must have rows in CUS_tCusMst (BrID, CusID, ConstCode) and CUS_tShrAcctMst
            ' (PrdID) for every event, not only the events that use them.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
            Dim value As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If (value <> "") And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, CStr(value))
                dsout = objTDll.FnXMLToDS(strLclRet(1))
                ' No rows means an unknown code, reported below as V002; the type lookup runs only
                ' when there is at least one row.
                If dsout.Tables.Count = 0 OrElse dsout.Tables(0).Rows.Count = 0 Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    dsout = objTDll.FnXMLToDS(strLclRet(1))
                    ' Only "Individual" gives "I". Every other constitution type gives "O", which
                    ' makes Fntask hide the 17 personal-detail controls.
                    If dsout.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strCons = "I"
                    Else
                        strCons = "O"
                    End If

                    ' The type is kept in ConstypeHdn so a later TXTPrdID event can choose "I" or
                    ' "O" without looking the code up again.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsout.Tables(0).Rows(0).Item("ConstType")
                    ' FntaskMember must run before Fntask, because it removes and recreates
                    ' TBLOMTASK and would discard rows Fntask had added. For any other
                    ' CustomerType, TBLOMTASK is left as received and Fntask appends to it.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, , strCons)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strConsMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strConsMsg)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                ' The customer-type event treats the constitution as "I" in every case, so the
                ' personal-detail controls are shown.
                Fntask(dsRtn, , "I")

            End If

            If (strPrdId <> "" And ctrlname = "TXTPrdID") Then

                ' A valid product fills WhetherRepatriate from HasRepatriate and ShrType from
                ' PrdShrtDesc, then redraws the controls. If FuncCUS_sSelShrMemType returns no
                ' table, that step is skipped, but the charges are still loaded.
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    dsRet = New DataSet
                    dsRet = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")))
                    If dsRet.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsRet.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsRet.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strCons = "I"
                        Else
                            strCons = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , strCons)
                    End If
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' The status is compared as a number, so "-1" and "-1.0" both match.
                    If CType(strChargeID(0), Double) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""
                        ' Replaces the current ChargeId with the product's charge IDs, separated by
                        ' "|", with none after the last. Rows C1, C2 and C3 give "C1|C2|C3"; with
                        ' no rows it is left empty.
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strPrdMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strPrdMsg)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' Element 1 is rebuilt from dsRtn here on every path, replacing any message text
            ' stored in it above.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per control through FnTaskGroup and changes the passed DataSet in
    ''' place. "U" and "H" count as ReadOnly, and "AM" first adds enabled, visible, read-only rows
    ''' for TXTConstCode and TXTPrdID. strCons "I" shows the 17 personal-detail controls and any
    ''' other value hides their rows. ReadOnly makes them visible but disabled for "I", and hidden
    ''' and read-only otherwise.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim uniq As Boolean
            uniq = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
            End If

            If strmode <> "ReadOnly" Then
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
    ''' Rebuilds TBLOMTASK from scratch: it removes the table, which ds must already contain or
    ''' Remove throws, and adds it back with one empty row and seven text columns. It then appends
    ''' rows for the membership controls. "Mem" shows them, enabled unless strmode is "U" or "H";
    ''' "NonMem" hides their rows; any other type adds nothing.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim uniq As Boolean
            uniq = False
            Dim drw As DataRow
            Dim strTabMem As String
            ds.Tables.Remove("TBLOMTASK")

            ds.Tables.Add("TBLOMTASK")

            drw = ds.Tables("TBLOMTASK").NewRow
            ' This first row stays blank because every FnTaskGroup call here passes IsNewDataRow
            ' True and so writes to a freshly added row. With one blank row, the first call
            ' computes index 0 + 1 = 1, adds a row and fills row 1.
            ds.Tables("TBLOMTASK").Rows.Add(drw)
            With ds.Tables("TBLOMTASK").Columns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            strTabMem = ""
            If strCusType = "Mem" Then
                strTabMem = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strTabMem = "HideMemDet"
            Else
                strTabMem = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strTabMem = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    ' The six repatriation controls follow WhetherRepatriate: "Yes" shows them,
                    ' and any other text hides their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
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
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                End If
            ElseIf strTabMem = "HideMemDet" Then
                ' NonMem: these 11 controls stay enabled but are invisible with their rows hidden;
                ' LBLAcctID and CBOWhetherRepatriate are also read-only.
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
    ''' Schema handed to each FuncGetXMLString call; set it before any entry point runs.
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
    ''' Source of the field captions used in the V002 and P010 messages.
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
    ''' Returns the next value of the sequence named by Purpose, read from the Value column of
    ''' GetNextValue's XML. A new sequence is initialized with fixed settings and takes the given
    ''' prefix and suffix; an existing one is advanced with strlocation instead.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strGet, strSet As String
            With objseq
                strGet = .GetCurrentValue(strUnqID, Purpose)

                'If no sequence found, initialize the sequence properties with the defaults and get the value  
                If (strGet = "") Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", Nothing)
                    strSet = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strSet).Tables(0).Rows(0).Item("Value")
                Else
                    strSet = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strSet).Tables(0).Rows(0).Item("Value")
                End If


            End With

        Catch ex As Exception
            Throw
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Writes one control's state into TBLOMTASK: CTLID plus ENABLE, VISIBLE, READONLY, ROWHIDE,
    ''' CLEARCTL and FOCUSTOCTRL. An omitted flag is the Char Nothing (Chr(0)) and is stored as an
    ''' empty string. IsNewDataRow False overwrites the last row, which throws on an empty table.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim drw As DataRow
            Dim inti As Integer
            ' With 3 rows, inti is 2. IsNewDataRow True makes it 3, and since Count 3 <= 3, a row
            ' is added and row 3 is written.
            inti = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                inti = inti + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= inti Then
                    drw = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drw)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(inti).Item("CTLID") = CtlID
            If yRnEnable <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(inti).Item("ENABLE") = ""
            If yRnVisible <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(inti).Item("VISIBLE") = ""
            If yRnReadOnly <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(inti).Item("READONLY") = ""
            If yRnRowHide <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(inti).Item("ROWHIDE") = ""
            If yRnClearCtl <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(inti).Item("CLEARCTL") = ""
            If FocusToCtlID <> Nothing Then dsTask.Tables("TBLOMTASK").Rows(inti).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(inti).Item("FOCUSTOCTRL") = ""
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Reserves the next value for strPurpose and branch. GetNextValue proposes it and SetNextValue
    ''' records it; if SetNextValue reports Changed other than "0", its Value replaces the proposal.
    ''' With no table or no row in the first result, the function returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsVal, dsAutoNum As New DataSet
            Dim strAutoNum As String
            With objseq
                dsVal = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsVal.Tables.Count > 0 Then
                    If dsVal.Tables(0).Rows.Count > 0 Then
                        strAutoNum = CType(dsVal.Tables(0).Rows(0).Item("Value"),  _
                        String)
                        dsAutoNum = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strAutoNum,  _
                        strPurpose, "", strBrID))

                        If dsAutoNum.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strAutoNum = dsAutoNum.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strAutoNum
                    End If
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose and branch without calling SetNextValue. It returns
    ''' Nothing when the result has no rows and throws when it has no table.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsVal, dsAutoNum As New DataSet
            Dim strAutoNum As String
            With objseq
                dsVal = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsVal.Tables(0).Rows.Count > 0 Then
                    strAutoNum = CType(dsVal.Tables(0).Rows(0).Item("Value"), String)
                    Return strAutoNum
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Stamps an address grid row (ITEMDET) with columns that depend on the operation and returns
    ''' it as attribute-format XML. NC/GC and A ask FnChkApprv first: "0" stamps an automatic
    ''' approval ("Auto", the date, APPROVE "Y"). Otherwise NC/GC mark the row for edit and A marks
    ''' it approved without approver fields. MC records only LSTMODBY and LSTMODDT, and every
    ''' operation gets CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim ds As New DataSet
            Dim StrXml As String
            Dim dsXml As New DataTable
            Dim i As Integer
            Dim Retval(2) As String
            Dim Query As String

            ds = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                Retval = objuna.FnChkApprv(strUnqID, StrMnuId)
                If Retval(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' These empty values add their columns but leave DBNull, because FnAssignToDS
                    ' writes no empty string.
                    FnAssignToDS(ds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(ds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(ds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                Retval = objuna.FnChkApprv(strUnqID, StrMnuId)
                If Retval(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(ds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(ds, "CRTDDT", AccessdDt, "ITEMDET")
            StrXml = objTDll.FnXMLInAttrFrmt(ds)
            Return StrXml
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' TblNumber is a String, so it selects a table by name; the callers here pass "ITEMDET". A new
    ''' column and an existing column are both filled on all rows. An empty value is never written
    ''' and leaves DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim i As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))

                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                Next
            Else
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                Next

            End If
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds a text column to the first table and sets it on the first row only. An existing column
    ''' of that name makes Columns.Add throw, and an empty table makes the row access throw.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Works like FnAssignToDS, but finds an existing column by an exact ColumnName comparison in a
    ''' loop. A missing column is added as text. A non-empty value is written to every row, and an
    ''' empty one leaves the rows as they are.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim i As Integer
        Dim blnCol As Boolean
        blnCol = False
        Try
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnCol = True
                    Exit For
                End If
            Next
            If blnCol = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
            Next
        Catch
            Throw
        Finally
        End Try
    End Function

End Class
End Namespace
