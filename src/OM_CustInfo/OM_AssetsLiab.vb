Namespace OM_CustInfo
''' <summary>
''' Screen-side handler for a customer's asset/liability detail record, keyed by branch and customer
''' id. Each public entry point except FnInitPage first parses the incoming screen XML through
''' FnAssgnEvToStr, which fills the shared fields (operation tag, user, menu, connection key). It
''' then branches on strOPRTN and returns a string array whose slot 0 is a status code and slot 1
''' the rebuilt screen XML with its messages. All state lives in instance fields, so two overlapping
''' calls on one instance overwrite each other's values.
''' </summary>
Public Class OM_AssetsLiab

#Region " XML Specific Variables"

    ''' <summary>
    ''' Return pairs: slot 0 carries the status code and slot 1 the XML. Dim X(2) declares three
    ''' slots, 0 to 2, and only 0 and 1 are filled. Several helpers called below return arrays that
    ''' replace these references outright rather than filling them.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' Filled by FnAssgnEvToStr from the event-control row. strOPRTN is the operation tag the
    ''' Select Case blocks branch on, and strUsrID and strMnuID are passed on to the data, draft and
    ''' unauthorized-record calls.
    ''' </summary>
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID As String
    Dim StringXml As String
    ''' <summary>
    ''' Composite record key "BrID|CusId". For example, branch "01" and customer "C9" give "01|C9".
    ''' The unauthorized-record and draft calls look records up by this key.
    ''' </summary>
    Dim Strscrmval As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Connection key built in FnAssgnEvToStr from user, screen and event time. objDATxn opens,
    ''' transacts and closes a connection under this key, and the data calls receive the same key so
    ''' they work on that connection.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Draft or pending-record key read from TBLCONTROLDEF.HDU_PK_ID. Operation U in FnFetchFrmDB
    ''' treats the value "-1" as no key.
    ''' </summary>
    Dim strPkid As String
    Dim strDtTime As String
    Dim strscreenxml As String
    ''' <summary>
    ''' Entity variables parsed out of the screen XML. FnRtnEntColValue reads them and
    ''' FnChngEntColValues changes them. FuncsetXMLString writes them back into the returned XML, so
    ''' values changed here reach the client.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ScrXmlSchema, _ScrXmlCaption As String
    ''' <summary>
    ''' StrErrMsg is the message XML that FuncAppendMessage adds codes to and FuncsetXMLString
    ''' embeds in slot 1. dsobj receives the first parse of the request from FnAssgnEvToStr and is
    ''' left untouched afterwards. Each name in this Dim gets its own New DataSet.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>", dsobj, ds, dssel, dsun As New DataSet
    ''' <summary>
    ''' True only between FuncBeginTransaction and the matching commit or rollback. The Finally
    ''' blocks of FnSetToDB and FnDeleteFrmDB roll back when it is still set, which happens when an
    ''' exception escapes mid-transaction.
    ''' </summary>
    Dim TxnFlag As Boolean
    Dim StrBrid, StrCusId As String
    Dim strLang As String
    Dim strbusnsdt As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String
    Dim StrOprBrId, StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2), Ret(2) As String
    Dim dsDesc As New DataSet
    Dim dsTmp As New DataSet
    ''' <summary>
    ''' Commit gate for FnSetToDB and FnDeleteFrmDB. It is reset to "-1" at the start of each, and
    ''' any step whose result is not "-1" sets it to "0". Only an unchanged "-1" leads to a commit.
    ''' </summary>
    Dim StrCommitFld As String
    ''' <summary>
    ''' Working DataSet that is edited and returned as XML. Some branches replace it wholesale with
    ''' a stored draft or pending record.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim StrEdit As String

#End Region

    ''' <summary>
    ''' Loads the screen for display according to strOPRTN. N and M validate and then fetch grid
    ''' data or a pending unauthorized version; G loads a draft; U loads a pending record by key; V
    ''' re-validates and reloads the grid; H loads history. No transaction is opened, and the
    ''' connection opened below is closed in Finally whatever happens.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, ByVal AllowOverride As Boolean) As String()

        Try
#Region " Converting to Dataset"
            ' Must run first: it sets strOPRTN, strUnqID, strConn and the other event fields that
            ' everything below depends on.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            ' Second parse of the same XML into dsRtn, the copy that is edited and returned; dsobj
            ' keeps the first parse unchanged.
            objXMLMsg.FuncgetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            strTblName = dsRtn.Tables("CUS_tAssetLiableDetl").TableName
            ' Reads row 0 of the detail table. With no rows the indexer throws, and the exception
            ' propagates to the caller. StrDispFld is passed as the display field to the
            ' pending-record and draft calls.
            StrDispFld = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId")
            StrBrid = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("BrID")
            StrCusId = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("CusId")
            Strscrmval = StrBrid + "|" + StrCusId
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Stamps the operating branch from the entity variable evBrId, then re-serializes so
            ' the XML given to validation below carries it.
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            XMLStr = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)
#End Region

            ' Opens the connection under strUnqID; each DAL call below passes the same key.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "N", "M"
                    With objbl
                        .ScrXmlSchema = _ScrXmlSchema
                        .ScrXmlCaption = _ScrXmlCaption
                        ' The FnRecValdtn result decides the path. "-1" gives the plain load with
                        ' descriptions. "1" goes on to the pending-record checks. Any other code
                        ' returns status "0" with the validator's own message.
                        StrLclRet = .FnRecValdtn(strUnqID, XMLStr)
                    End With
                    If StrLclRet(0) = "-1" Then
                        ' Fetches the branch and customer names. The result's BrName and
                        ' CustomerName columns are renamed to the screen's DBrId and DCusId, the
                        ' columns are added to dsRtn if absent, and row 0 is copied across. The
                        ' same block recurs in the branches below.
                        Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                        If Ret(0) = "-1" Then
                            dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                            dsDesc.Tables(0).TableName = "CUS_tAssetLiableDetl"
                            dsDesc.Tables("CUS_tAssetLiableDetl").Columns("BrName").ColumnName = "DBrId"
                            dsDesc.Tables("CUS_tAssetLiableDetl").Columns("CustomerName").ColumnName = "DCusId"
                            If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DBrId") Then
                                dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DBrId")
                            End If
                            If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DCusId") Then
                                dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DCusId")
                            End If
                            dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId")
                            dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId")
                        End If
                        ' Status is success even when the description lookup did not return "-1";
                        ' in that case the names stay as sent.
                        StrRet(0) = "-1"
                    ElseIf StrLclRet(0) = "1" Then
                        Dim dsUnAuthLcl As New DataSet
                        ' Looks for a pending unauthorized version of this record under its menu
                        ' and BrID|CusId key. The returned array replaces StrRet, so its slot 0
                        ' code ("6", another non-zero value or "0") also becomes the returned
                        ' status unless it is overwritten below.
                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId)
                        ' Code "6" keeps the screen data as sent, fills in the descriptions and
                        ' adds message P009; the caller receives "6" as the status.
                        If StrRet(0) = "6" Then
                            Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                            If Ret(0) = "-1" Then
                                dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tAssetLiableDetl"
                                dsDesc.Tables("CUS_tAssetLiableDetl").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tAssetLiableDetl").Columns("CustomerName").ColumnName = "DCusId"
                                If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DBrId") Then
                                    dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DBrId")
                                End If
                                If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DCusId") Then
                                    dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DCusId")
                                End If
                                dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId")
                                dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId")
                            End If
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", strLang, "MSG"), "")
                            StrRet(1) = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)
                        ElseIf StrRet(0) <> "0" Then
                            ' Any other non-zero code: the pending screen XML sits in the first
                            ' cell of the first returned table. It is parsed twice, first the
                            ' wrapper and then the stored screen, and the result replaces dsRtn
                            ' entirely.
                            dsun = objTheDll.FnXMLToDS(StrRet(1), "")
                            dsRtn = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")

                            If dsRtn.Tables(0).Rows.Count > 0 Then
                                ' Refreshes the record-status entity values with the "N","N"
                                ' flags. For modify, the modified status, user and date from
                                ' FnFetchRecStatus then overwrite the matching entity variables.
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, Strscrmval, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                If strOPRTN = "M" Then
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                    If StrRetLcl(0) = "-1" Then
                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))

                                    End If
                                End If
                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tAssetLiableDetl"
                                    dsDesc.Tables("CUS_tAssetLiableDetl").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tAssetLiableDetl").Columns("CustomerName").ColumnName = "DCusId"
                                    If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DBrId")
                                    End If
                                    If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DCusId")
                                    End If
                                    dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId")
                                    dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId")
                                End If
                            End If
                        Else
                            ' Code "0" means no pending version exists, so the stored grid rows
                            ' are loaded instead.
                            Dim strgrdxml As String()
                            strgrdxml = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)
                            If strgrdxml(0) = "-1" Then
                                dssel = objTheDll.FnXMLToDS(strgrdxml(1), "")
                                dssel.Tables(0).tablename = "ITEMDET"
                                ' Grid rows travel to the client as one XML string in
                                ' TBLCONTROL.AsstLiab_GrdXml. The table is renamed ITEMDET before
                                ' FnXMLInAttrFrmt formats it, and the business date is set
                                ' alongside.
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Busnsdt") = strbusnsdt

                                objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, strScrMval, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")

                                If strOPRTN = "M" Then
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                    If StrRetLcl(0) = "-1" Then
                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                    End If
                                End If
                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tAssetLiableDetl"
                                    dsDesc.Tables("CUS_tAssetLiableDetl").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tAssetLiableDetl").Columns("CustomerName").ColumnName = "DCusId"
                                    If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DBrId")
                                    End If
                                    If Not dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tAssetLiableDetl").Columns.Add("DCusId")
                                    End If
                                    dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DBrId")
                                    dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId") = dsDesc.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId")
                                End If
                                StrRet(0) = "-1"
                            Else
                                ' No grid data came back: the status is "0" with message V017.
                                StrRet(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            End If
                        End If
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                        StrRet(1) = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)
                    End If
                Case "G" 'if draft is forced
                    Dim dsDraft As New DataSet
                    Dim strDraft() As String
                    ' Re-read from the working copy. Only a non-empty key fetches a draft; an
                    ' empty key returns "-1" with the screen as sent.
                    strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    If Not strPkid = "" Then
                        strDraft = objDraft.FnGetDraft(strUnqID, strPkid)
                        If strDraft(0) = "-1" Then
                            dsDraft = objTheDll.FnXMLToDS(strDraft(1), "")
                            ' The draft's screen XML is nested in the first cell, so it is
                            ' unwrapped and replaces dsRtn. The key used for the fetch is then
                            ' written back so the returned screen still carries it.
                            dsRtn = objTheDll.FnXMLToDS(dsDraft.Tables(0).Rows(0)(0), "")
                            dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPkid
                            ' An integer -1 assigned into a String slot; VB converts it to "-1".
                            StrRet(0) = -1
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                    Else
                        StrRet(0) = -1
                    End If
                Case "U" 'If new authorization is in place on draft
                    ' U needs a real key: "-1" ends with message V017 and status "0".
                    If strPkid = "-1" Then
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                    Else
                        Dim dsUnAuth As New DataSet
                        Dim strunauth() As String
                        ' Fetches the pending record by key and unwraps its nested XML into dsRtn.
                        ' It then refreshes the status entity values, including the modified
                        ' status, user and date.
                        strunauth = objuna.FnGETUnAuth(strunqid, strpkid)
                        If strunauth(0) = "-1" Then
                            dsUnAuth = objTheDll.FnXMLToDS(strunauth(1), "")
                            dsRtn = objTheDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0)(0), "")

                            objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, Strscrmval, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                    End If
                Case "V"    ' if validations need to be called from client on change

                    Dim ErrXML As String
                    Dim ValdXML As New DataSet
                    Dim dtGrdVald As New DataTable
                    With objbl
                        .ScrXmlSchema = _ScrXmlSchema
                        .ScrXmlCaption = _ScrXmlCaption
                        ' Validates the current working copy rather than the raw request.
                        StrLclRet = .FnRecValdtn(strUnqID, objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrMsg))
                    End With
                    ' Unlike N and M, a "-1" from validation here ends with V017 and status "0";
                    ' only other codes lead on to the grid reload.
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRet(0) = "0"
                    Else
                        Dim strgrdxml As String()
                        strgrdxml = objdal.Fngetdata(strunqid, StrBrid, StrCusId)
                        If strgrdxml(0) = "-1" Then
                            ValdXML = objTheDll.FnXMLToDS(strgrdxml(1), "")
                            ValdXML.Tables(0).tablename = "ITEMDET"
                            dsRtn.Tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml") = objTheDll.FnXMLInAttrFrmt(ValdXML)
                            dsRtn.Tables("TBLCONTROL").Rows(0)("Busnsdt") = strbusnsdt

                            ' Status refresh with first flag "Y", where the N, M and U paths pass
                            ' "N".
                            objsys.FnReturnRecStatusEnt(strunqid, strlang, strMnuID, Strscrmval, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            StrRet(0) = "-1"
                        Else
                            ' A failed grid fetch still returns status "-1", with message P019
                            ' attached.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"), "")
                            StrRet(0) = "-1"
                        End If
                    End If
                Case "H"

                    Dim ErrXML, dtInsrc As String
                    Dim ValdXML As New DataSet
                    Dim dtGrdVald As New DataTable
                    With objbl
                        .ScrXmlSchema = _ScrXmlSchema
                        .ScrXmlCaption = _ScrXmlCaption
                        ' Validates the untouched first parse in dsobj. History loads only when
                        ' the result is "1"; any other code returns the validator's message with
                        ' status "0".
                        StrLclRet = .FnRecValdtn(strUnqID, objXMLMsg.FuncsetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    End With
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                        StrRet(0) = "0"

                    Else
                        Dim hisxml() As String
                        ' History is fetched by the TBLCONTROLDEF key and signals success with
                        ' "1", not "-1". Its rows replace the grid XML.
                        hisxml = objdal.FnGetHist(strUnqID, strPkid)
                        If hisxml(0) = "1" Then
                            ValdXML = objTheDll.FnXMLToDS(hisxml(1), "")
                            ValdXML.Tables(0).tablename = "ITEMDET"
                            dsRtn.Tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml") = objTheDll.FnXMLInAttrFrmt(ValdXML)
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                    End If

            End Select

            ' All branches end here: slot 1 is rebuilt from dsRtn, the entity values and every
            ' message appended above.
            StrRet(1) = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)

            Return StrRet


        Catch ex As Exception
            ' Rethrown unchanged; Finally still closes the connection.
            Throw


        Finally
            objDATxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Validation component used by all the methods. Its schema and caption are set from this
    ''' class's own values before each FnRecValdtn call.
    ''' </summary>
    Dim objbl As New BL_CustInfo.BL_AssetsLiab '' object creation for buisiness logic class

    ''' <summary>
    ''' Saves the screen inside one transaction according to strOPRTN. NC, GC and MC write the
    ''' record and, when approval applies, a pending unauthorized copy. NF and GF store a draft; A
    ''' approves and R rejects a pending record. Each step returning other than "-1" flips
    ''' StrCommitFld to "0", and the single commit-or-rollback at the end of each branch makes the
    ''' steps all-or-nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try

#Region "Local Variable Declaration"
            Dim StrAudit As String = "N", StrReject As String = "Y"
            Dim ds As New DataSet
            Dim StrUnAuth(2), StrAuth(2) As String
            Dim gridxml As String = "-1"
            Dim i, actionstatus As Integer
            Dim dsQry As DataSet
            Dim dsTmp, dsPrevAuth, dsCurrAuth, dsUpdDs As DataSet
            Dim Outercnt, Innercnt As Integer
            Dim StrGrdXml, StrGrdVal, StrGrdBrid, StrGrdCusId As String
            Dim delcnt As Integer
            Dim strAcDesc As String

#End Region

            ' Both flags start at success, and failing steps below lower them. An operation tag
            ' matching no case keeps status "-1" and returns the parsed screen.
            StrRet(0) = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncgetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            strTblName = dsRtn.Tables("CUS_tAssetLiableDetl").TableName
            StrDispFld = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId")
            StrBrid = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("BrID")
            StrCusId = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("CusId")
            Strscrmval = StrBrid + "|" + StrCusId
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Business date and operating branch come from the event fields set by FnAssgnEvToStr.
            ' strXML is the serialized screen that the draft cases store.
            dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDt") = strbusnsdt
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = StrOprBrId
            strXML = objTheDll.FnDSToXML(dsRtn)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN
                Case "NC", "GC", "MC"
                    Dim StrErrId As String
                    Dim StrValXml As String
                    Dim StrAuditVal As String = "N"
                    Dim StrRejectVal As String = "Y"
                    Dim strpl As Integer = 0

                    With objbl
                        .ScrXmlSchema = _ScrXmlSchema
                        .ScrXmlCaption = _ScrXmlCaption
                        ' The validation result picks the path. "-1" is the plain save and "1" the
                        ' save with approval checks. Any other code stops with E001 and status "0"
                        ' before any transaction starts.
                        StrLclRet = .FnRecValdtn(strUnqID, XMLStr)
                    End With
                    If StrLclRet(0) = "-1" Then
                        ' Grid rows are taken from the first parse, round-tripped through a
                        ' DataSet and written into the working copy in attribute form.
                        StrGrdXml = dsobj.tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml")
                        ds = objTheDll.FnXMLToDS(StrGrdXml, "")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds)
                        ' Only schema and caption are set on objdal; the XML built inside this
                        ' With comes from objXMLMsg.
                        With objdal
                            .ScrXmlSchema = _ScrXmlSchema
                            .ScrXmlCaption = _ScrXmlCaption
                            StrValXml = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)
                        End With
                        ' The transaction opens only after validation has passed, and TxnFlag
                        ' marks it for the rollback in Finally.
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True

                        ' The insert's message becomes StrErrMsg whatever the outcome; a code
                        ' other than "-1" also blocks the commit.
                        StrLclRet = objdal.FnInsAssetLiab(strUnqID, strMnuID, StrValXml, strDtTime, strUsrID, StrAudit, StrReject, strpl, AllowOverride, strOPRTN, StrLang)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                        If StrLclRet(0) <> "-1" Then
                            StrErrMsg = StrLclRet(1)
                            StrCommitFld = "0"
                        End If
                        ' Each grid row is marked GrdRecStatus "U" before the screen is serialized
                        ' into strXML, so the pending copy stored below carries that status on
                        ' every row.
                        For Outercnt = 0 To ds.tables(0).rows.count - 1
                            ds.tables(0).rows(Outercnt)("GrdRecStatus") = "U"
                        Next
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds)
                        strXML = objTheDll.FnDSToXML(dsRtn)

                        ' Approval check: a non-zero result means this menu needs authorization,
                        ' so a pending copy is written in the same transaction.
                        StrUnAuth = objuna.FnChkApprv(strUnqID, strMnuID)
                        If StrUnAuth(0) <> 0 Then
                            ' When a parent screen is set, the parent's pending record is looked
                            ' up under the same BrID|CusId key. A "0" result inserts the parent's
                            ' XML first, and this screen's copy only if that succeeds. Any other
                            ' result inserts just this screen's copy.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, Strscrmval, StrOprBrId)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    Else
                                        StrCommitFld = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                        ' Example: the insert returns "-1" but the pending-copy insert returns
                        ' "0". StrCommitFld becomes "0", both writes roll back together, and the
                        ' status is "0".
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

                        If StrLclRet(0) = "1" Then 'if firing of validations is explicitly called from client
                            StrGrdXml = dsobj.tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml")
                            ds = objTheDll.FnXMLToDS(StrGrdXml, "")
                            ' Same save, but the approval setting changes the write. With no
                            ' approval ("0"), the main record is updated directly with flag "N"
                            ' and value 1. With approval, the record is inserted and its pending
                            ' copy is either created or updated in place.
                            StrUnAuth = objuna.FnChkApprv(strUnqID, strMnuID)
                            With objdal
                                .ScrXmlSchema = _ScrXmlSchema
                                .ScrXmlCaption = _ScrXmlCaption
                                StringXml = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)
                            End With
                            objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                            TxnFlag = True
                            If StrUnAuth(0) = "0" Then
                                StrLclRet = objdal.FnUpdAssetLiab(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, "N", 1, strOPRTN, StrLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            Else
                                ' Looks for this screen's own pending record; "0" means none
                                ' exists yet, so new pending entries are inserted as in the path
                                ' above.
                                StrAuth = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId)

                                If StrAuth(0) = "0" Then
                                    StrLclRet = objdal.FnInsAssetLiab(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, StrAuditVal, StrRejectVal, strpl, AllowOverride, strOPRTN, StrLang)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If

                                    For Outercnt = 0 To ds.tables(0).rows.count - 1
                                        ds.tables(0).rows(Outercnt)("grdrecstatus") = "U"
                                    Next
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds)
                                    strscreenxml = objTheDll.FnDSToXML(dsRtn)


                                    If _ParentMnuId <> "" Then

                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, Strscrmval, StrOprBrId)

                                        If StrLclRet(0) = "0" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"
                                            End If
                                            If StrLclRet(0) = "-1" Then

                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                                If StrLclRet(0) <> "-1" Then
                                                    StrCommitFld = "0"
                                                End If
                                            Else
                                                StrCommitFld = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)

                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"
                                            End If

                                        End If

                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    End If
                                Else
                                    ' A pending copy already exists. The record is inserted, and
                                    ' the existing pending entry is overwritten with the new
                                    ' screen XML instead of a second one being added.
                                    StrLclRet = objdal.FnInsAssetLiab(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, StrAuditVal, StrRejectVal, strpl, AllowOverride, strOPRTN, StrLang)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                    For Outercnt = 0 To ds.tables(0).rows.count - 1
                                        ds.tables(0).rows(Outercnt)("grdrecstatus") = "u"
                                    Next
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("AsstLiab_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds)

                                    strscreenxml = objTheDll.FnDSToXml(dsRtn)
                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strscreenxml, strUsrID, strDtTime)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If

                                End If
                            End If
                            ' Forced-draft save: the draft is deleted in the same transaction, so
                            ' a failed delete also rolls back the save.
                            If strOPRTN = "GC" Then
                                StrLclRet = objDraft.FnDeleteDraft(strUnqID, strPkid)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If

                            ' P001 is appended for MC before the commit decision, so it appears
                            ' even when the transaction rolls back.
                            If strOPRTN = "MC" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"), "")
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
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        End If

                    End If

                Case "NF"
                    ' Stores the whole screen XML as a new draft under BrID|CusId, and the
                    ' returned array replaces StrRet. Success adds P005 with status "-1"; failure
                    ' adds E001 with "0" and rolls back.
                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, Strscrmval, StrOprBrId, StrDispFld, strXML, strUsrID, strDtTime)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else

                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")

                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                Case "GF"
                    ' Clears the shared ds field. The draft key is read from the first parse in
                    ' dsobj, and the existing draft under it is overwritten.
                    Me.ds = New DataSet
                    strpkid = dsobj.tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strPkid, StrDispFld, strXml, strUsrID, strDtTime)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else


                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")


                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                Case "A"

                    Dim StrUpAuth, StrErrorFlag, StrApproveFlag As String
                    Dim dsAuth As New DataSet
                    Dim dsTemp As New DataSet
                    Dim dsMain As New DataSet
                    Dim dsTempMain As New DataSet
                    Dim UaValue As Integer = 1 'strvalue(ua value) set to 1 during authorization
                    StrApproveFlag = "N"
                    StrUpAuth = "Y"

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True

                    Dim strApprv() As String

                    ' FnApprove returns "1" together with the pending record, or a code from 2 to
                    ' 5. Codes 2 to 5 map to messages P014, P007, V040 and P008; 3 to 5 force a
                    ' rollback, while 2 leaves the commit flag as it stands.
                    strApprv = objuna.FnApprove(strunqid, strmnuid, Strscrmval, StrOprBrId, strUsrID, strDtTime)
                    If strApprv(0) = "1" Then
                        dsauth = objTheDll.FnXMLToDS(strApprv(1), "")
                        ' The pending screen XML is nested in the first cell. It is unwrapped and
                        ' then copied, so the columns added next change only dstempmain.
                        dstemp = objTheDll.FnXMLToDS(dsauth.Tables(0).Rows(0)(0), "")
                        dstempmain = dstemp.Copy()

                        ' Each column of row 0 of each approval table, except the first, becomes a
                        ' new column on the detail table. Example: a table with columns c0, c1, c2
                        ' adds c1 and c2 to the detail rows with row 0's values.
                        For Outercnt = 0 To dsauth.Tables.Count - 1
                            For Innercnt = 1 To dsauth.Tables(Outercnt).Columns.Count - 1
                                FnAssignToDS(dstempmain, dsauth.Tables(Outercnt).Columns(Innercnt).ToString, dsauth.Tables(Outercnt).Rows(0)(Innercnt))
                            Next
                        Next

                        strXML = objTheDll.FnDSToXml(dstempmain)

                        ' The enriched record is written with approve flag "N" and value 1, then
                        ' its pending entry is deleted. Both must return "-1" for P003; otherwise
                        ' E001 is used and the transaction rolls back.
                        StrLclRet = objdal.FnUpdAssetLiab(strMnuID, strUnqID, strXML, strDtTime, StrUsrId, StrApproveFlag, UaValue, strOPRTN, StrLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        StrLclRet = objuna.FnDeleteUnAuth(strUnqId, strMnuID, Strscrmval, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            StrErrorFlag = "P003"
                        Else
                            StrErrorFlag = "E001"
                        End If
                    ElseIf strApprv(0) = "2" Then
                        StrErrorFlag = "P014"
                    ElseIf strApprv(0) = "3" Then
                        StrErrorFlag = "P007"
                        StrCommitFld = "0"
                    ElseIf strApprv(0) = "4" Then
                        StrErrorFlag = "V040"
                        StrCommitFld = "0"
                    ElseIf strApprv(0) = "5" Then
                        StrErrorFlag = "P008"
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
                    ' The message is appended after the commit or rollback, using whichever code
                    ' was chosen above.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErrorFlag, "PROCESS", objTheDll.FNReadResource(StrErrorFlag, strLang, "MSG"), "")
                Case "R"
                    Dim StrApproveFlag As String
                    Dim UaValue As Integer = 0
                    Dim StrRejFlag As String = "R"
                    StrApproveFlag = "N"

                    objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ' Reject serializes the working copy, removes the pending entry and writes the
                    ' record with flag "R" and value 0. Success gives P004; any failure gives E001
                    ' and a rollback.
                    StringXml = objTheDll.FnDSToXML(dsRtn)
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, Strscrmval, StrOprBrId)

                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    StrLclRet = objdal.FnUpdAssetLiab(strmnuid, strunqid, StringXml, strDtTime, StrUsrId, StrRejFlag, UaValue, strOPRTN, StrLang)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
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

            StrRet(1) = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' TxnFlag is still set here only when an exception left a transaction open; that
            ' transaction is rolled back before the connection closes.
            If TxnFlag Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try


    End Function
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Returns list items for a purpose code. The request is parsed only for its event fields,
    ''' since FnAssgnEvToStr sets strUnqID. objsys then builds the list with empty filter
    ''' collections, and the result is returned as XML. Both purpose cases are empty, so all codes
    ''' are handled alike.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim RetXml As New DataSet, ReqFlds, TmpDs As DataSet
        Dim EbXml, ExtrnlFltr As New Collection
        Try
            ' Passes the shared ds field ByRef, so it is replaced by a new DataSet.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncgetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

            Select Case strPurpose
                Case "BSOPR"

                Case "CY"

            End Select
            objsys.FuncInitComp()
            RetXml = objsys.FnRtnListItem(strUnqId, strPurpose, EbXml, ExtrnlFltr)
            FnRtnListItem = objTheDll.FnDSToXML(RetXml)


        Catch ex As Exception
            Throw
        Finally

            RetXml = Nothing
        End Try

    End Function
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal AllowOverride As Boolean)

    End Function

    Dim objdal As New DAL_CustInfo.DAL_AssetsLiab '' object creation for Data access class
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim OBJBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Adds a String column ItmName to CUS_tAssetLiableDetl and sets it to ItmVal on as many rows
    ''' as the first table holds. DataColumnCollection.Add throws when the name already exists, so
    ''' each name can be added only once per DataSet; the exception is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Dim count As Integer
        Try
            DSet.Tables("CUS_tAssetLiableDetl").Columns.Add(ItmName, Type.GetType("System.String"))

            For count = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("CUS_tAssetLiableDetl").Rows(count)(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds the initial screen without touching the database. It parses the request into local
    ''' DataSets that shadow the fields, names the DataSet DETAIL, and stamps the business date and
    ''' operating branch from the entity variables. It returns "-1" with the XML and does not call
    ''' FnAssgnEvToStr, so no event fields are refreshed.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim dsobj, dsRtn As New DataSet
            Dim StrRetcode(2) As String
            dsRtn.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsRtn, StrErrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsobj, dsRtn, StrErrmsg)
            dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            StrRetcode(0) = "-1"
            StrRetcode(1) = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)

            Return StrRetcode
        Catch
            Throw

        End Try

    End Function
    ''' <summary>
    ''' Parses the request twice: once into the entity collection and a fresh DS, and once into a
    ''' DataSet whose first table's row 0 holds the event fields. Those are copied into the shared
    ''' fields and joined into the connection key. Example: user "ab", screen "cd" and time "1 2"
    ''' give "abcd1 2", and removing the spaces gives "abcd12". A missing event column throws and is
    ''' rethrown.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Dim dsevcontrol As New DataSet
        Try
            ' DS is ByRef, so the caller's variable now points at this new instance.
            DS = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, dsevcontrol, DS, StrErrMsg)
            strScrID = dsevcontrol.Tables(0).Rows(0)("evScrId")
            strUsrID = dsevcontrol.Tables(0).Rows(0)("evUsrId")
            strOPRTN = dsevcontrol.Tables(0).Rows(0)("evOprtnTag")
            strMnuID = dsevcontrol.Tables(0).Rows(0)("evMnuId")
            strDtTime = dsevcontrol.Tables(0).Rows(0)("evDateTime")
            StrOprBrId = dsevcontrol.Tables(0).Rows(0)("evBrId")
            strunqid = strUsrID + strScrid + strDtTime
            strUnqId = Replace(strUnqID, " ", "")
            strLang = dsevcontrol.Tables(0).Rows(0)("evUsrBrwLang")
            strbusnsdt = dsevcontrol.Tables(0).Rows(0)("evBusnsDt")
            ' The connection string is read from configuration on every call.
            strConn = OBJBConfg.GetCnStr
        Catch ex As Exception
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
    ''' When set, FnSetToDB may insert the parent's pending record, built from ParentXML, in the
    ''' same transaction as this screen's own.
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
    ''' <summary>
    ''' Schema and caption are copied onto objbl and objdal before validation and passed to each
    ''' schema-aware FuncgetXMLString parse.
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
    ''' Deletes the record for operation D inside one transaction and returns an Object holding the
    ''' status/XML array. The transaction begins before the operation check, so any other tag writes
    ''' nothing and leaves TxnFlag set, and Finally then rolls the empty transaction back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, ByVal AllowOverride As Boolean)
        Try
            StrRet(0) = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strTblName = dsRtn.Tables("CUS_tAssetLiableDetl").TableName
            StrDispFld = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("DCusId")
            StrBrid = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("BrID")
            StrCusId = dsRtn.Tables("CUS_tAssetLiableDetl").Rows(0)("CusId")
            Strscrmval = StrBrid + "|" + StrCusId
            dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDt") = strbusnsdt

            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            TxnFlag = True

            Select Case strOPRTN
                Case "D"
                    With objbl
                        .ScrXmlSchema = _ScrXmlSchema
                        .ScrXmlCaption = _ScrXmlCaption
                        ' A "-1" from validation deletes at once. Otherwise FnAstLiabseditChk
                        ' decides, and the deletion proceeds only when it returns "-1".
                        StrLclRet = .FnRecValdtn(strUnqID, strXML)

                    End With
                    If StrLclRet(0) = "-1" Then
                        ' Pending unauthorized entries are removed first, and the main record is
                        ' deleted only if that succeeded. Both must return "-1" for P002;
                        ' otherwise the DAL's message is returned with status "0" and the
                        ' transaction rolls back.
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strmnuid, strscrmval, strlang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelAstLiab(strUnqId, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, StrLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' Only slot 0 is replaced by the check's result. When it is not "-1",
                        ' nothing is written, the empty transaction commits, and that code is
                        ' returned as the status.
                        StrLclRet(0) = objdal.FnAstLiabseditChk(strUnqId, StrBrid, StrCusId)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqId, strmnuid, strscrmval, strlang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelAstLiab(strUnqId, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, StrLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select
            ' Slot 1 is rebuilt from dsRtn and the messages, replacing whatever message the delete
            ' branches stored there.
            StrLclRet(1) = objXMLMsg.FuncsetXMLString(ColnEntVar, dsRtn, StrErrmsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet
        Catch
            Throw
        Finally
            If TxnFlag Then
                objDatxn.FuncRollbackTransaction(strunqid)
            End If
            objDatxn.FuncCloseConnection(strunqid)
        End Try

    End Function


End Class
End Namespace
