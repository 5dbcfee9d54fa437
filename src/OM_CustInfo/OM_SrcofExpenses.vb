' Loads, saves, approves, rejects and deletes an expenses record keyed by branch id and customer
' id, moving it around as screen XML. FnFetchFrmDB, FnSetToDB, FnDeleteFrmDB and FnRtnListItem
' first pass the incoming XML through FnAssgnEvToStr, which fills the shared ev fields (operation
' tag, user, menu, branch, language, connection key), and then branch on the operation tag in
' strOPRTN. Data goes from the XML into dsobj and dsRtn, through objbl for validation and objdal,
' objuna and objDraft for storage, and returns as a string array whose slot 0 is "-1" on success
' and "0" on failure. Writes run in one Serializable transaction on the connection keyed by
' strUnqID. The sticky StrCommitFld flag chooses commit or rollback, and TxnFlag lets the Finally
' blocks roll back after an exception.
Imports System.Data
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports TTDataAccess.FRW.TTDataAccess


Namespace OM_CustInfo
''' <summary>
''' Calls on one instance share every field below and each public method overwrites them at its
''' start, so calls on the same instance must not overlap.
''' </summary>
Public Class OM_SrcofExpenses

    ''' <summary>
    ''' Result array returned by the public methods. With upper bound 2 it has three slots, but only
    ''' slot 0 (status, "-1" or "0") and slot 1 (screen XML) are filled. Some branches replace the
    ''' whole array with one returned by a helper call.
    ''' </summary>
    Private StrRet(2) As String
    ''' <summary>
    ''' Holds the latest result from an objbl, objdal or objuna call, with "-1" as the success code
    ''' in most calls. Being a field, it keeps its value between calls on the same instance.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strXML As String
    Private strScrID As String
    Private strUsrID As String
    Private strOPRTN As String
    Private strMnuID As String
    Private StringXml As String
    ''' <summary>
    ''' Branch id and customer id joined by a pipe: BrID "01" and CusId "C7" give "01|C7". This is
    ''' the record key passed to objuna, objsys and objDraft.
    ''' </summary>
    Private strScrMVal As String
    Private strTblName As String
    Private strConn As String
    ''' <summary>
    ''' Connection key built in FnAssgnEvToStr. It is passed to objDATxn to open, begin, commit,
    ''' roll back and close, and to every objbl, objdal, objuna and objDraft call within a method.
    ''' </summary>
    Private strUnqID As String
    Private strPkid As String
    Private strDtTime As String
    Private strscreenxml As String
    ''' <summary>
    ''' Entity collections filled while parsing and passed back into every FuncSetXMLString, so
    ''' values set through FnChngEntColValues appear in the returned XML.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    ''' <summary>
    ''' Message XML that FuncAppendMessage builds on. It is written into slot 1 of the result
    ''' together with dsRtn.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Holds the parsed incoming XML as FnAssgnEvToStr left it. Grid XML and some validations read
    ''' from it rather than from dsRtn.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    ''' <summary>
    ''' True from each FuncBeginTransaction until the matching commit or rollback. The Finally
    ''' blocks roll back while it is still True, which happens only when an exception escapes
    ''' between those points.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrBrid, StrCusId, strLang As String
    Private strbusnsdt As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    ''' <summary>
    ''' Operator branch taken from evBrId. It is written into TBLCONTROL.OprBrID and passed to the
    ''' objuna and objsys calls.
    ''' </summary>
    Private StrOprBrId As String
    Private StrDispFld As String
    Private dsStat As New DataSet
    Private StrRetLcl(2) As String
    Private Ret(2) As String
    Dim dsDesc As New DataSet
    ''' <summary>
    ''' Sticky outcome flag for a write. Each method sets it to "-1", any step returning something
    ''' other than "-1" turns it to "0", and nothing turns it back, so one failed step forces a
    ''' rollback.
    ''' </summary>
    Private StrCommitFld As String
    ''' <summary>
    ''' Working copy of the screen data. It is read from the request, changed or replaced by fetched
    ''' XML, and serialized into slot 1 of the result.
    ''' </summary>
    Dim dsRtn As New DataSet
    Private StrEdit As String
    Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objdal As New WELNONO.DAL_CustInfo.DAL_SrcofExpenses
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Owns the connections and transactions, keyed by strUnqID.
    ''' </summary>
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objbl As New WELNONO.BL_CustInfo.BL_SrcofExpenses
    Private objadd As New DAL_Address
    Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Reads the record for display. The outcome is chosen by strOPRTN: "N"/"M" for live or queued
    ''' data, "G" for a draft, "U" for a queued copy by key, "V" for a view of live data, and "H"
    ''' for history. The connection is opened without a transaction and is always closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            ' Sets strOPRTN, strUnqID, strConn and the other ev fields that every step below
            ' depends on, so it must run first.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            strTblName = dsRtn.Tables("CUS_tExpenses").TableName
            ' Rows(0) throws when CUS_tExpenses or CUS_tCusMst arrives without rows, and the
            ' exception is rethrown to the caller.
            StrDispFld = dsRtn.Tables("CUS_tExpenses").Rows(0)("DCusId")
            StrBrid = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            StrCusId = dsRtn.Tables("CUS_tExpenses").Rows(0)("CusId")
            strScrMVal = StrBrid & "|" & StrCusId

            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Stamps the caller's branch into the control row before XMLStr is rebuilt, so
            ' validation and storage see the operator branch.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrId

            ' XMLStr is reassigned from dsRtn, so the "N"/"M" validation below checks the stamped
            ' data rather than the raw request.
            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' Any other tag skips every branch and only returns the parsed data with StrRet(0) as
            ' left by an earlier call.
            Select Case strOPRTN
                Case "N", "M"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The validation result decides the path: "-1" only refreshes descriptions,
                    ' "1" looks for a queued copy or the live record, and any other value is
                    ' returned as a failure with its message.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' Replaces the displayed names with fresh ones. FnGetDescFld returns XML
                        ' whose first table has BrName and CustomerName; these are renamed to the
                        ' screen columns DBrId and DCusId and copied into row 0 of the two screen
                        ' tables. The same block recurs in three more places below.
                        Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                        If Ret(0) = "-1" Then
                            dsDesc = objTheDll.FnXMLToDS(Ret(1))
                            dsDesc.Tables(0).TableName = "CUS_tExpenses"
                            dsDesc.Tables("CUS_tExpenses").Columns("BrName").ColumnName = "DBrId"
                            dsDesc.Tables("CUS_tExpenses").Columns("CustomerName").ColumnName = "DCusId"
                            ' The incoming XML may lack the description columns, so they are added
                            ' before assignment. Assigning to a missing column would throw.
                            If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                            End If
                            If Not dsRtn.Tables("CUS_tExpenses").Columns.Contains("DCusId") Then
                                dsRtn.Tables("CUS_tExpenses").Columns.Add("DCusId")
                            End If
                            dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DBrId")
                            dsRtn.Tables("CUS_tExpenses").Rows(0)("DCusId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DCusId")
                        End If
                        StrRet(0) = "-1"
                    ElseIf StrLclRet(0) = "1" Then
                        Dim dsUnAuth As New DataSet
                        ' The status code picks the source. "6" keeps the request data and adds
                        ' P009, another non-"0" value loads the queued XML, and "0" reads the live
                        ' record through Fngetdata.
                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                        If StrRet(0) = "6" Then
                            Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                            If Ret(0) = "-1" Then
                                dsDesc = objTheDll.FnXMLToDS(Ret(1))
                                dsDesc.Tables(0).TableName = "CUS_tExpenses"
                                dsDesc.Tables("CUS_tExpenses").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tExpenses").Columns("CustomerName").ColumnName = "DCusId"
                                If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                End If
                                If Not dsRtn.Tables("CUS_tExpenses").Columns.Contains("DCusId") Then
                                    dsRtn.Tables("CUS_tExpenses").Columns.Add("DCusId")
                                End If
                                dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DBrId")
                                dsRtn.Tables("CUS_tExpenses").Rows(0)("DCusId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DCusId")
                            End If
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", strLang, "MSG"), "")
                            ' This value is replaced at the end of the method, where slot 1 is
                            ' rebuilt for every operation.
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        ElseIf StrRet(0) <> "0" Then
                            ' The queued screen XML sits in the first cell of the first table.
                            ' dsRtn is replaced wholesale, so the OprBrID stamped above is not
                            ' carried into it.
                            dsun = objTheDll.FnXMLToDS(StrRet(1))
                            dsRtn = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0)(0))
                            If dsRtn.Tables(0).Rows.Count > 0 Then
                                ' Called with "N","N" here but "Y","N" in the live-record branch.
                                ' These flags are the only difference between the two calls.
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                If strOPRTN = "M" Then
                                    ' Only modify mode copies the stored edit status, last
                                    ' modifier and modified time into the entity collections.
                                    ' Rows(0) assumes FnFetchRecStatus returned at least one row.
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                    If StrRetLcl(0) = "-1" Then
                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                    End If
                                End If
                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1))
                                    dsDesc.Tables(0).TableName = "CUS_tExpenses"
                                    dsDesc.Tables("CUS_tExpenses").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tExpenses").Columns("CustomerName").ColumnName = "DCusId"
                                    If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                    End If
                                    If Not dsRtn.Tables("CUS_tExpenses").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tExpenses").Columns.Add("DCusId")
                                    End If
                                    dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DBrId")
                                    dsRtn.Tables("CUS_tExpenses").Rows(0)("DCusId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DCusId")
                                End If
                            End If
                        Else
                            Dim strData() As String
                            ' No queued copy exists, so the live grid rows are loaded into the
                            ' control row's Address_GrdXml as attribute-formatted XML.
                            strData = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)
                            If strData(0) = "-1" Then
                                dssel = objTheDll.FnXMLToDS(strData(1))
                                ' Renamed to ITEMDET before formatting into Address_GrdXml. Every
                                ' grid load in this class uses the same name.
                                dssel.Tables(0).TableName = "ITEMDET"

                                dsRtn.Tables("TBLCONTROL").Rows(0)("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)

                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                If strOPRTN = "M" Then
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                    If StrRetLcl(0) = "-1" Then
                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                    End If
                                End If

                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1))
                                    dsDesc.Tables(0).TableName = "CUS_tExpenses"
                                    dsDesc.Tables("CUS_tExpenses").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tExpenses").Columns("CustomerName").ColumnName = "DCusId"
                                    If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                    End If
                                    If Not dsRtn.Tables("CUS_tExpenses").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tExpenses").Columns.Add("DCusId")
                                    End If
                                    dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DBrId")
                                    dsRtn.Tables("CUS_tExpenses").Rows(0)("DCusId") = dsDesc.Tables("CUS_tExpenses").Rows(0)("DCusId")
                                End If
                                StrRet(0) = "-1"
                            Else
                                ' Fngetdata failed. StrLclRet still holds the validation result
                                ' from above, so its slot 1 becomes the message.
                                StrRet(0) = "0"
                                StrErrMsg = StrLclRet(1)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            End If
                        End If
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    End If
                Case "G"

                    Dim dsDraft As New DataSet
                    ' The draft key is read again from dsRtn, so a "G" request depends only on
                    ' HDU_PK_ID and not on any earlier field value.
                    strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' With no key, no draft is read and the request data is returned with status
                    ' "-1".
                    If strPkid <> "" Then
                        Dim strDraft() As String
                        strDraft = objDraft.FnGetDraft(strUnqID, strPkid)
                        If strDraft(0) = "-1" Then
                            dsDraft = objTheDll.FnXMLToDS(strDraft(1))
                            ' The draft's screen XML is in the first cell. The key is written back
                            ' because the loaded XML replaces the whole of dsRtn.
                            dsRtn = objTheDll.FnXMLToDS(dsDraft.Tables(0).Rows(0)(0))
                            dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPkid
                            ' The integer -1 is converted implicitly and stored as the string
                            ' "-1".
                            StrRet(0) = -1
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        End If
                    Else
                        StrRet(0) = -1
                    End If

                Case "U"
                    ' A key of "-1" is answered with V017 and status "0" without calling objuna.
                    If strPkid = "-1" Then
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                    Else
                        Dim dsUnAuth As New DataSet
                        Dim strUnAuth() As String
                        ' Fetches a queued copy by key. On success its XML replaces dsRtn, and
                        ' record status and modification fields are filled as in modify mode.
                        strUnAuth = objuna.FnGETUnAuth(strUnqID, strPkid)
                        If strUnAuth(0) = "-1" Then
                            dsUnAuth = objTheDll.FnXMLToDS(strUnAuth(1))
                            dsRtn = objTheDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0)(0))
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(0) = "0"
                        End If
                    End If
                Case "V"
                    Dim dsselcus As New DataSet
                    Dim dtselcus As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Validates the XML rebuilt from dsobj, the request as received, instead of
                    ' the stamped dsRtn.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    ' In this branch a "-1" from validation is answered with V017 and status "0".
                    ' Any other result goes on to load the live record.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                    Else
                        Dim strcust() As String
                        strcust = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)
                        If strcust(0) = "-1" Then
                            dsselcus = objTheDll.FnXMLToDS(strcust(1))
                            dsselcus.Tables(0).TableName = "ITEMDET"

                            dsRtn.Tables("TBLCONTROL").Rows(0)("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsselcus)
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                            End If

                            StrRet(0) = "-1"
                        Else
                            ' When Fngetdata fails, P019 is added to the messages but status stays
                            ' "-1".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"))
                            StrRet(0) = "-1"

                        End If

                    End If

                Case "H"
                    Dim dsgret As New DataSet
                    Dim dtrec As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    ' History is loaded only when validation returns "1". Otherwise the validation
                    ' message is returned with status "0".
                    If StrLclRet(0) <> "1" Then
                        StrRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                    Else
                        Dim strHist() As String
                        strHist = objdal.FnGetHist(strUnqID, strPkid)
                        ' FnGetHist is tested for "1" as its success code, unlike the "-1" tested
                        ' after most other calls.
                        If strHist(0) = "1" Then
                            dsgret = objTheDll.FnXMLToDS(strHist(1))
                            dsgret.Tables(0).TableName = "ITEMDET"

                            dsRtn.Tables("TBLCONTROL").Rows(0)("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsgret)
                            StrRet(0) = -1
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        End If
                    End If

            End Select
            ' Slot 1 is rebuilt from dsRtn and StrErrMsg for every tag, replacing anything stored
            ' there by the branches above.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and after a rethrown exception alike, so the connection keyed by
            ' strUnqID is never left open.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Saves the record according to strOPRTN. "NC"/"GC"/"MC" store live data and possibly a queued
    ''' copy, "NF"/"GF" insert or update a draft, "A" approves, and "R" rejects. Each write branch
    ''' begins a Serializable transaction and ends it through StrCommitFld.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim BlnLdData As String = "N"
            Dim BlnLdHist As String = "Y"
            Dim dsgrid As New DataSet
            Dim strretArr(2), StrTmp(2) As String
            Dim RecStatus As String = "-1"
            ' Defaults to success so branches that do not set StrRet(0) still report "-1".
            ' StrCommitFld starts clean for this call.
            StrRet(0) = "-1"
            StrCommitFld = "-1"

            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strTblName = dsRtn.Tables("CUS_tExpenses").TableName
            StrDispFld = dsRtn.Tables("CUS_tExpenses").Rows(0)("DCusId")
            StrBrid = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            StrCusId = dsRtn.Tables("CUS_tExpenses").Rows(0)("CusId")
            strScrMVal = StrBrid & "|" & StrCusId
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrId
            strXML = objTheDll.FnDSToXML(dsobj)
            ' strXML ends as the serialized dsRtn. This is the XML saved as a draft by "NF" and
            ' "GF".
            strXML = objTheDll.FnDSToXML(dsRtn)
            ' The connection is opened before the tag is examined. Finally closes it on every
            ' path.
            objDATxn.FuncCreateConnection(strUnqID, strConn)


            Select Case strOPRTN
                ' A validation result of "-1" inserts the record; "1" updates it or queues the
                ' update. Any other value returns E001 without opening a transaction.
                Case "NC", "GC", "MC"
                    Dim Action As String = "N"
                    Dim LdHist As String = "Y"
                    Dim UpdateOrderNum As Integer = 0
                    Dim strxml1 As String
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)
                    If StrLclRet(0) = "-1" Then
                        ' The grid is taken from the request (dsobj) and re-formatted into dsRtn,
                        ' so the stored XML carries the caller's grid rows.
                        Dim grdxml As String = dsobj.Tables("TBLCONTROL").Rows(0)("Address_GrdXml")
                        dsgrid = objTheDll.FnXMLToDS(grdxml)
                        dsRtn.Tables("TBLCONTROL").Rows(0)("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsgrid)

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        objdal.ScrXmlCaption = _ScrXmlCaption
                        strxml1 = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        ' Everything up to the commit below runs in one transaction. A failure in
                        ' any later step rolls back the insert too.
                        objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                        TxnFlag = True
                        ' Inserts with BlnLdData "N", BlnLdHist "Y" and UpdateOrderNum 0. A result
                        ' other than "-1" clears StrCommitFld.
                        StrLclRet = objdal.FnInsMemSrcExp(strUnqID, strMnuID, strxml1, strDtTime, strUsrID, BlnLdData, BlnLdHist, UpdateOrderNum, AllowOverride, strOPRTN, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If


                        ' Every grid row is marked "U" before the queued copy is serialized, so an
                        ' approved copy carries its rows as updates rather than new rows.
                        For i As Integer = 0 To dsgrid.Tables(0).Rows.Count - 1
                            dsgrid.Tables(0).Rows(i)("GrdRecStatus") = "U"
                        Next

                        dsRtn.Tables("TBLCONTROL").Rows(0)("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsgrid)
                        strXML = objTheDll.FnDSToXML(dsRtn)

                        ' A non-zero result from FnChkApprv means the record must also be queued
                        ' through FnInsertUnAuth. The string is compared with the number 0 by
                        ' implicit conversion.
                        strretArr = objuna.FnChkApprv(strUnqID, strMnuID)
                        If strretArr(0) <> 0 Then
                            ' With a parent menu set, the parent's XML is queued first when the
                            ' parent has no entry yet ("0"). The record's own XML is then queued
                            ' only if that insert succeeded.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                                If StrLclRet(0) = "0" Then

                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If

                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    Else
                                        ' A failed parent insert skips the record's own entry and
                                        ' forces a rollback.
                                        StrCommitFld = "0"
                                    End If

                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                        ' Commits only if every step above kept StrCommitFld at "-1". Either way
                        ' TxnFlag is cleared so Finally does not roll back again.
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    Else

                        ' Update path for an existing record.
                        If StrLclRet(0) = "1" Then

                            Dim grdxml As String = dsobj.Tables("TBLCONTROL").Rows(0)("Address_GrdXml")
                            dsgrid = objTheDll.FnXMLToDS(grdxml)
                            strretArr = objuna.FnChkApprv(strUnqID, strMnuID)

                            objdal.ScrXmlSchema = _ScrXmlSchema
                            objdal.ScrXmlCaption = _ScrXmlCaption
                            StringXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                            TxnFlag = True
                            ' "0" from FnChkApprv writes the change straight to the live record
                            ' with flag "N" and order number 1.
                            If strretArr(0) = "0" Then

                                StrLclRet = objdal.FnUpdMemSrcExp(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, "N", 1, strOPRTN, strLang)

                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                            Else
                                ' When no queued entry exists ("0"), the record is inserted and a
                                ' new queued copy is created, with the same parent-menu handling
                                ' as the insert path.
                                StrTmp = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                If StrTmp(0) = "0" Then

                                    StrLclRet = objdal.FnInsMemSrcExp(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, Action, LdHist, UpdateOrderNum, AllowOverride, strOPRTN, strLang)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If

                                    ' Lower-case "grdrecstatus" still finds the "GrdRecStatus"
                                    ' column, because DataRow column lookup by name ignores case
                                    ' when the name is unambiguous.
                                    For i As Integer = 0 To dsgrid.Tables(0).Rows.Count - 1
                                        dsgrid.Tables(0).Rows(i)("grdrecstatus") = "U"
                                    Next

                                    dsRtn.Tables("TBLCONTROL").Rows(0)("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsgrid)

                                    strscreenxml = objTheDll.FnDSToXML(dsRtn)

                                    If _ParentMnuId <> "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                                        If StrLclRet(0) = "0" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"
                                            End If

                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                                If StrLclRet(0) <> "-1" Then
                                                    StrCommitFld = "0"
                                                End If
                                            Else
                                                StrCommitFld = "0"
                                            End If

                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"
                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    End If
                                Else

                                    ' A queued entry already exists, so after FnInsMemSrcExp the
                                    ' entry is overwritten through FnUpdateUnAuth with the rows
                                    ' marked "U", instead of adding a second one.
                                    StrLclRet = objdal.FnInsMemSrcExp(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, Action, LdHist, UpdateOrderNum, AllowOverride, strOPRTN, strLang)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If

                                    For i As Integer = 0 To dsgrid.Tables(0).Rows.Count - 1
                                        dsgrid.Tables(0).Rows(i)("grdrecstatus") = "U"
                                    Next

                                    dsRtn.Tables("TBLCONTROL").Rows(0)("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsgrid)

                                    strscreenxml = objTheDll.FnDSToXML(dsRtn)
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strscreenxml, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If
                            End If

                            ' Saving from a draft deletes that draft inside the same transaction,
                            ' so a failed save keeps it. This step sits only in the branch for a
                            ' validation result of "1".
                            If strOPRTN = "GC" Then
                                StrLclRet = objDraft.FnDeleteDraft(strUnqID, strPkid)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                            If strOPRTN = "MC" Then
                                ' Modify saves add P001 whether or not the transaction later
                                ' commits.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"))
                            End If

                            If StrCommitFld = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                                StrRet(0) = "-1"
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                                StrRet(0) = "0"
                            End If
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                        End If
                    End If

                ' "NF" stores strXML as a new draft under strScrMVal. StrRet is replaced by
                ' FnInsertDraft's array, whose slot 0 drives both the message and the commit.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strXML, strUsrID, strDtTime)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrRet(0) = "-1" Then
                        ' P005 on success, E001 otherwise. The commit below follows the same test.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                Case "GF"
                    ds = New DataSet
                    ' The draft key is read from the request (dsobj). strPkid from dsRtn is
                    ' overwritten before FnUpdateDraft uses it.
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strPkid, StrDispFld, strXML, strUsrID, strDtTime)


                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                ' Approval. objuna.FnApprove returns a code and, on "1", the stored XML plus extra
                ' columns. These are merged, written to the live record, and the queued entry is
                ' deleted.
                Case "A"
                    Dim iAp As String
                    Dim StrApTmp(2) As String
                    Dim diffds, tempds, AuthDs, TmpDs As New DataSet
                    Dim blnLdData2 As String = "N"
                    Dim UpdateOrderNum2 As Integer = 1
                    Dim blnLdHist2 As String = "Y"

                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True

                    ' Codes "1" to "5" map to messages P003/E001, P014, P007, V040 and P008. Codes
                    ' "3", "4" and "5" force a rollback, while "2" commits nothing extra but keeps
                    ' StrCommitFld at "-1".
                    StrApTmp = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If StrApTmp(0) = "1" Then
                        tempds = objTheDll.FnXMLToDS(StrApTmp(1))
                        ' The first cell of the first returned table holds the screen XML. The
                        ' remaining columns of the returned tables hold extra values.
                        AuthDs = objTheDll.FnXMLToDS(tempds.Tables(0).Rows(0)(0))
                        TmpDs = AuthDs.Copy
                        ' Every returned table's columns from index 1 onward are added to
                        ' CUS_tExpenses in the copy, each set to that table's row 0 value. Each
                        ' table therefore needs at least one row, and index 0 is skipped because
                        ' it is the XML already parsed.
                        For Tmp As Integer = 0 To tempds.Tables.Count - 1
                            For colcount As Integer = 1 To tempds.Tables(Tmp).Columns.Count - 1
                                FnAssignToDS(TmpDs, tempds.Tables(Tmp).Columns(colcount).ToString, tempds.Tables(Tmp).Rows(0)(colcount))
                            Next
                        Next
                        strXML = objTheDll.FnDSToXML(TmpDs)
                        ' Written with blnLdData2 "N" and UpdateOrderNum2 1, the same flag and
                        ' order values used for a direct update.
                        StrLclRet = objdal.FnUpdMemSrcExp(strMnuID, strUnqID, strXML, strDtTime, strUsrID, blnLdData2, UpdateOrderNum2, strOPRTN, strLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' The queued entry is deleted in the same transaction, so a failure here
                        ' also undoes the write to the live record.
                        StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            iAp = "P003"
                        Else
                            iAp = "E001"
                        End If
                    ElseIf StrApTmp(0) = "2" Then
                        iAp = "P014"
                    ElseIf StrApTmp(0) = "3" Then
                        iAp = "P007"
                        StrCommitFld = "0"
                    ElseIf StrApTmp(0) = "4" Then
                        iAp = "V040"
                        StrCommitFld = "0"
                    ElseIf StrApTmp(0) = "5" Then
                        iAp = "P008"
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    ' The message is appended after the transaction ends, keyed by the code chosen
                    ' above.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, iAp, "PROCESS", objTheDll.FNReadResource(iAp, strLang, "MSG"))


                ' Rejection. The queued entry is dropped through FnReject and the live record is
                ' written with the tag "R" in the slot where other calls pass "N". Both steps
                ' share one transaction.
                Case "R"
                    Dim strReloadTag As String = "R"
                    Dim UpdateOrderNum As Integer = 0
                    Dim strLdHist As String = "N"
                    objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    TxnFlag = True
                    ' Serializes dsRtn as it arrived, so the rejection writes the request data.
                    StringXml = objTheDll.FnDSToXML(dsRtn)
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    StrLclRet = objdal.FnUpdMemSrcExp(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, strReloadTag, UpdateOrderNum, strOPRTN, strLang)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' P004 and "-1" only when both steps succeeded, otherwise E001 and "0". The
                    ' commit below uses the same flag.
                    If StrCommitFld = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If

                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

            End Select
            ' Slot 1 is always the rebuilt screen XML carrying the accumulated messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Reached with TxnFlag still True only when an exception escaped after a transaction
            ' began. Rolling back here keeps partial writes out of the store.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for a dropdown as XML. The ev fields are set first so that strUnqID is
    ''' available for objsys.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim StrOut As String
        Dim clnMn As New Collection
        Dim clnsb As New Collection
        Dim dsList As New DataSet
        Try
            ' Parses into the shared ds field and sets strUnqID.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            ' Neither purpose adds entries to clnMn or clnsb, so both collections reach objsys
            ' empty.
            Select Case strPurpose
                Case "BSOPR"


                Case "CY"

            End Select
            ' FuncInitComp runs before FnRtnListItem on every call.
            objsys.FuncInitComp()
            dsList = objsys.FnRtnListItem(strUnqID, strPurpose, clnMn, clnsb)
            ' The list dataset is returned as XML text.
            StrOut = objTheDll.FnDSToXML(dsList)
            Return StrOut
        Catch ex As Exception
            Throw
        Finally
            dsList = Nothing
        End Try
    End Function

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object

    End Function

    ''' <summary>
    ''' Deletes the record and its queued entries in one Serializable transaction. Only tag "D" does
    ''' any work.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False) As Object
        Try
            StrRet(0) = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            strTblName = dsRtn.Tables("CUS_tExpenses").TableName
            StrDispFld = dsRtn.Tables("CUS_tExpenses").Rows(0)("DCusId")
            StrBrid = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            StrCusId = dsRtn.Tables("CUS_tExpenses").Rows(0)("CusId")
            strScrMVal = StrBrid & "|" & StrCusId

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            ' The transaction begins before the tag is checked. For any tag other than "D", it
            ' stays open with TxnFlag True and Finally rolls it back.
            objDATxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
            TxnFlag = True

            Select Case strOPRTN
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' A validation result of "-1" deletes at once; any other result first asks
                    ' FnSrcExpseditChk.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                    If StrLclRet(0) = "-1" Then
                        ' Queued entries go first. The live record is deleted only if that
                        ' succeeded, and both steps share the transaction.
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelSrcExp(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            ' On success P002 is appended. On failure the delete's own message is
                            ' taken and the status is forced to "0".
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else

                        ' Only the status string is replaced. Any value other than "-1" deletes
                        ' nothing, leaves StrCommitFld at "-1" so the empty transaction commits,
                        ' and that value becomes StrRet(0) at the end.
                        StrLclRet(0) = objdal.FnSrcExpseditChk(strUnqID, StrBrid, StrCusId)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelSrcExp(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If
                    End If
                    ' The commit depends only on the flag, which any failed delete step turns to
                    ' "0".
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select

            ' StrLclRet is a field, so for a tag other than "D" slot 0 still holds whatever an
            ' earlier call on this instance left there.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            ' The returned status comes from StrLclRet, not from the "-1" set at the start.
            StrRet(0) = StrLclRet(0)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back an open transaction after an exception, or after a tag that matched no
            ' case.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Prepares a blank screen. The request XML is parsed into the control dataset, and the
    ''' caller's branch is copied into OprBrID. The result is always "-1" with the resulting XML,
    ''' and no connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DsControls As New DataSet
            ' The control dataset is named DETAIL before parsing fills it.
            DsControls.DataSetName = "DETAIL"
            Dim ds As New DataSet
            Dim StrOut(2) As String
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, DsControls, StrErrMsg, _ScrXmlSchema)
            ' The second overload fills the local ds, which hides the ds field, with the ev
            ' values; the branch is read from its first table.
            objXMLMsg.FuncGetXMLString(strxml, ds, DsControls, StrErrMsg)
            DsControls.Tables("TBLCONTROL").Rows(0)("OprBrID") = ds.Tables(0).Rows(0)("evBrId")
            StrOut(0) = "-1"
            StrOut(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsControls, StrErrMsg)
            Return StrOut
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the ev values from the request into the shared fields and parses the screen data into
    ''' DS. Every public method except FnInitPage and FnCallFrmUIEvent calls this first.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet) As Object
        Try
            ' DS is passed ByRef and replaced here, so the caller's dataset field always starts
            ' empty for this request.
            DS = New DataSet
            Dim ds1 As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            ' The second overload yields the ev values in the first table of ds1. A missing ev
            ' column or an empty table throws and is rethrown.
            objXMLMsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)
            strScrID = ds1.Tables(0).Rows(0)("evScrId")
            strUsrID = ds1.Tables(0).Rows(0)("evUsrId")
            strOPRTN = ds1.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = ds1.Tables(0).Rows(0)("evMnuId")
            strDtTime = ds1.Tables(0).Rows(0)("evDateTime")
            StrOprBrId = ds1.Tables(0).Rows(0)("evBrId")
            ' The key joins user, screen and date-time and then drops spaces. User "U1", screen
            ' "S2" and time "T 3" give "U1S2T3".
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            strLang = ds1.Tables(0).Rows(0)("evUsrBrwLang")
            strbusnsdt = ds1.Tables(0).Rows(0)("evBusnsDt")
            ' The connection string is read on every call, so a change in configuration takes
            ' effect on the next request.
            strConn = objBConfg.GetCnStr
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to CUS_tExpenses and sets it to ItmVal in each row. Used
    ''' by approval to carry extra returned values into the saved XML.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Dim iTr As Integer
        Try
            ' Columns.Add throws if a column with this name already exists, and the exception is
            ' rethrown, so each ItmName must be new to the table.
            DSet.Tables("CUS_tExpenses").Columns.Add(ItmName, Type.GetType("System.String"))
            ' The row count is read from the first table while the rows written are those of
            ' CUS_tExpenses.
            For iTr = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("CUS_tExpenses").Rows(iTr)(ItmName) = ItmVal.ToString
            Next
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
    ''' A non-empty value makes both save paths of FnSetToDB queue ParentXML under this menu id
    ''' before the record's own XML, when the parent has no queued entry yet.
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
    ''' Queued only while ParentMnuId is non-empty, and only when FnFetchFrmUnAuth returns "0" for
    ''' the parent.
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
    ''' Passed to every FuncGetXMLString call that takes a schema, and copied onto objbl and objdal
    ''' before validation or saving.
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
    ''' Copied onto objbl before each validation and onto objdal before saves. Nothing else in this
    ''' class reads it.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property


End Class
End Namespace
