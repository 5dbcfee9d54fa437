Imports TTDataAccess.FRW
Imports WELNONOFRW
Imports WELNONO.CUS.DAL
Imports WELNONO.CUS.BL
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator


Imports WELNONOFRW.FRW.CBS_Config


Namespace CUS.OM
    ''' <summary>
    ''' Operation manager for a customer's director-details screen. Each public entry point takes
    ''' the screen XML, unpacks it into DataSets and entity-variable collections, and branches on an
    ''' operation tag to fetch, validate, save, draft, authorise, reject or delete. It returns a
    ''' string array whose slot 0 is a status code and slot 1 the rebuilt screen XML. Status "-1" is
    ''' the success code almost everywhere, except the history lookup, which succeeds on "1". The
    ''' fields below carry state between the helper methods and the entry point that called them.
    ''' </summary>
    Public Class clsOM_CusDirDet
        ''' <summary>
        ''' Class-level result array used by FnSetToDB and FnDeleteFrmDB; FnInitPage, FnFetchFrmDB
        ''' and FnCallFrmUIEvent declare a local StrRet that hides it.
        ''' </summary>
        Dim StrRet(2) As String
        Dim strRetVal(2) As String
        ''' <summary>
        ''' Scratch result of BL, DAL and unauthorised-store calls; slot 0 is read as the status of
        ''' the most recent step, so each call overwrites the previous verdict.
        ''' </summary>
        Dim StrLclRet(2) As String
        Dim strXML As String
        Dim strMode As String
        Dim strScrID As String
        Dim strUsrID As String
        ''' <summary>
        ''' Operation tag copied from evOprtnTag by FnAssgnEvToStr; every Select Case in the fetch,
        ''' save and delete paths switches on it.
        ''' </summary>
        Dim strOPRTN As String
        Dim strMnuID As String
        Dim strLogDt As String
        Dim strKeyID As String
        Dim StringXml As String
        Dim strKyFlds As String
        ''' <summary>
        ''' Screen key built by FnAssgnEvToStr as branch id, a pipe, then customer id; the
        ''' unauthorised and draft stores are addressed by it together with the menu id.
        ''' </summary>
        Dim strScrMVal As String
        Dim strDispFields As String
        Dim strTblName As String
        Dim strbusnsdt As String
        Dim strConn As String
        ''' <summary>
        ''' Key under which objDATxn holds the connection and transaction, so create, begin, commit,
        ''' rollback and close must all see the same value within one call.
        ''' </summary>
        Dim strUnqID As String
        ''' <summary>
        ''' Draft or unauthorised record key taken from TBLCONTROLDEF.HDU_PK_ID; the "G", "U" and
        ''' "H" fetches and the "GC" draft clean-up use it.
        ''' </summary>
        Dim strPkid As String
        ''' <summary>
        ''' Raised once a transaction has begun so the error handlers know a rollback is needed.
        ''' </summary>
        Dim TxnFlag As Boolean
        ''' <summary>
        ''' Branch id and customer id from row 0 of the incoming first table; the DAL look-ups for
        ''' this screen are keyed by this pair.
        ''' </summary>
        Dim Strbrid As String
        Dim strcustid As String
        Dim strCusId As String
        Dim Ret(2) As String
        Dim intretval As Integer
        Dim strlogdate As String
        Dim strLang As String
        Dim strDtTime As String
        Dim strsel() As String
        Dim strscreenxml As String
        Dim StrOprBrID As String
        Dim StrMsgParam As String
        Dim strerrmsg1 As String
        Dim BlnRes As Boolean = False
        Dim dsOM As DataSet
        Dim colParam As Collection
        ''' <summary>
        ''' Entity-variable collections filled by FuncGetXMLString and read with FnRtnEntColValue;
        ''' they are passed back into FuncSetXMLString, so values changed with FnChngEntColValues
        ''' reach the returned XML.
        ''' </summary>
        Dim ColnEntVar() As Collection
        ''' <summary>
        ''' Screen schema and caption text set through the properties at the bottom; they must be
        ''' set before any entry point runs, because the parser, validator and DAL receive them.
        ''' </summary>
        Dim _ScrXmlSchema As String
        Dim _ScrXmlCaption As String
        Dim StrRetLcl(2) As String
        ''' <summary>
        ''' Message accumulator that starts as an empty ERRMSG element; FuncAppendMessage adds to
        ''' it. As a field it keeps earlier messages for later calls on the same instance.
        ''' </summary>
        Dim StrErrMsg As String = ("<ERRMSG></ERRMSG>")
        Dim dss As DataSet, DsMst As New DataSet
        Dim objds, dsnew, dsobj, objds1, dsapp, dsby As New DataSet
        Dim dsdraft As New DataSet
        Dim ds As New DataSet
        Dim dsHis As New DataSet
        Dim dssel As New DataSet
        Dim ds1 As New DataSet
        Dim dssupd As New DataSet
        Dim dsGur As New DataSet
        Dim dsAddr As New DataSet
        Dim dsun As New DataSet
        Dim dsStat As New DataSet
        Dim dsDesc As New DataSet
        ''' <summary>
        ''' Helper used for XML-to-DataSet conversion, attribute-format serialisation and resource
        ''' message lookup.
        ''' </summary>
        Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objdal As New WELNONO.CUS.DAL.clsDAL_CusDirDet
        Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Connection and transaction manager; every call on it is keyed by strUnqID.
        ''' </summary>
        Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objbl As New WELNONO.CUS.BL.clsBL_CusDirDet
        Dim objadd As New DAL_Address
        Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
#Region "Page Initialization"
        ''' <summary>
        ''' Prepares the empty screen: parses the incoming XML, stamps business date, operating
        ''' branch and HdnAddrRd "Y" into TBLCONTROL row 0, and returns status "-1" with the
        ''' re-serialised screen.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String) As String()
            Try
                Dim dsinit As New DataSet
                Dim StrRet(2) As String
                ' The function result is pointed at the local array first, so filling StrRet's
                ' slots below fills the value returned.
                FnInitPage = StrRet
                dsinit.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsinit, StrErrMsg, _ScrXmlSchema)
                ' Business date and branch come from the entity variables, not from the screen
                ' fields, so the values the client sent in these columns are replaced.
                dsinit.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsinit.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsinit.Tables("TBLCONTROL").Rows(0).Item("HdnAddrRd") = "Y"
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsinit, StrErrMsg)

            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Fetching Data from DB"
        ''' <summary>
        ''' Loads screen data for the fetch-type tags N/M, G, U, V and H. It picks data from the
        ''' live tables, the unauthorised store, the draft store or history, and it adds
        ''' descriptions, address XML, task rows and record-status entity variables.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String) As String()
            Try
                Dim StrKeyid As String
                Dim strXml As String
                Dim StrRet(2) As String
                Dim straddxml As String
                Dim i As Integer
                ' Same array-reference binding as in FnInitPage: the Exit Function path returns
                ' whatever was written into this local StrRet.
                FnFetchFrmDB = StrRet
                ' Must run before the connection is created, since it sets strUnqID and strConn
                ' and replaces dsobj with a freshly parsed DataSet.
                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strUnqID, strConn)

                ' Tags not listed below do nothing and fall through to return the still-empty
                ' local array.
                Select Case strOPRTN

                    Case "N", "M" ''"N" is a new record, "M" is an edit with updated value
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        ' Validator outcomes: "-1" prepares an empty entry screen, "0" is returned
                        ' untouched, "1" looks in the unauthorised store and then the live tables,
                        ' and any other code becomes a V002 validation message.
                        StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)
                        'For Customer Information branch id accountid fields to be made autofill
                        dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("BrID") = Strbrid
                        dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("CusID") = strcustid
                        If StrLclRet(0) = "-1" Then
                            ' The director id field is reset to a single space before the task
                            ' rows are built.
                            dsobj.Tables("SAM_tDirectorDetl").Rows(0).Item("DirectorID") = " "

                            ' fntask writes TBLOMTASK rows into dsobj itself, because a DataSet is
                            ' a reference type even when passed ByVal.
                            fntask(dsobj)
                            ' FnGetDescFld returns the branch name and customer name. They are
                            ' renamed to DBrID and DCusID to match the display columns, which are
                            ' added to the link table when missing, and only row 0 is copied. If
                            ' the status is not "-1", the descriptions stay unchanged.
                            Ret = objdal.FnGetDescFld(strUnqID, Strbrid, strcustid)

                            If Ret(0) = "-1" Then

                                dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                dsDesc.Tables(0).TableName = "SAM_tCustDirectorAcctLink"
                                dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("BrName").ColumnName = "DBrID"
                                dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("CustomerName").ColumnName = "DCusID"

                                If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DBrID") Then
                                    dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DBrID")
                                End If
                                If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DCusID") Then
                                    dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DCusID")
                                End If


                                dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID")
                                dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID")
                            End If
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = XMLStr
                            Exit Function
                        ElseIf StrLclRet(0) = "0" Then
                            FnFetchFrmDB = StrLclRet
                            Exit Function

                        ElseIf StrLclRet(0) = "1" Then
                            Dim dsUnAuth As New DataSet
                            ' StrRet now refers to the unauthorised-store result array. Code "6"
                            ' keeps the incoming screen and adds message P010. Codes other than
                            ' "0" load the pending screen, and "0" reads the live tables.
                            StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                            If StrRet(0) = "6" Then

                                Ret = objdal.FnGetDescFld(strUnqID, Strbrid, strcustid)

                                If Ret(0) = "-1" Then

                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "SAM_tCustDirectorAcctLink"
                                    dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("BrName").ColumnName = "DBrID"
                                    dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("CustomerName").ColumnName = "DCusID"

                                    If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DBrID") Then
                                        dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DBrID")
                                    End If
                                    If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DCusID") Then
                                        dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DCusID")
                                    End If


                                    dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID")
                                    dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID")
                                End If
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                ' The result keeps status "6" from the store call, and slot 1 is
                                ' replaced with the screen plus the P010 process message.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTheDll.FNReadResource("P010", "en-US", "MSG"), "")
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                            ElseIf StrRet(0) <> "0" Then

                                ' The store returns XML whose first cell holds the saved screen
                                ' XML, so it is parsed twice and the inner DataSet replaces dsobj.
                                dsun = objTheDll.FnXMLToDS(StrRet(1), "")
                                dsobj = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")
                                ' When the saved screen's first table has no rows, nothing is
                                ' rebuilt and the store's own result array is returned as is.
                                If dsobj.Tables(0).Rows.Count > 0 Then

                                    objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, _
                                                                      strOPRTN, StrOprBrID, "N", "N")
                                    fntask(dsobj)
                                    ' FnFetchRecStatus supplies SendToEdit, LstModBy and LstModDt.
                                    ' Copying them into the entity variables makes them travel
                                    ' back in the XML that FuncSetXMLString builds.
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, Strbrid, strcustid)
                                    If StrRetLcl(0) = "-1" Then
                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                    End If

                                    Ret = objdal.FnGetDescFld(strUnqID, Strbrid, strcustid)

                                    If Ret(0) = "-1" Then

                                        dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                        dsDesc.Tables(0).TableName = "SAM_tCustDirectorAcctLink"
                                        dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("BrName").ColumnName = "DBrID"
                                        dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("CustomerName").ColumnName = "DCusID"

                                        If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DBrID") Then
                                            dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DBrID")
                                        End If
                                        If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DCusID") Then
                                            dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DCusID")
                                        End If


                                        dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID")
                                        dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID")
                                    End If
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                    Return StrRet
                                End If
                            Else
                                ' Nothing is pending, so the director rows come from the live
                                ' tables. They are renamed ITEMDET and stored as attribute-format
                                ' XML in the grid column.
                                strsel = objdal.Fngetdata(strUnqID, Strbrid, strcustid)
                                If strsel(0) = "-1" Then
                                    dssel = objTheDll.FnXMLToDS(strsel(1), "")
                                    dssel.Tables(0).TableName = "ITEMDET"
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)

                                    ' The first TBLCONTROL column is read by position and parsed
                                    ' as the director grid; the V and H branches read
                                    ' GrdDirDetl_GrdXml by name.
                                    strXml = dsobj.Tables("TBLCONTROL").Rows(0).Item(0)
                                    dsAddr = objTheDll.FnXMLToDS(strXml, "")
                                    ' HdnAddr holds each director's address rows as attribute XML,
                                    ' keyed by DirectorID with purpose "CUS". A failed lookup
                                    ' leaves an empty string. FnSetToDB later reads this column
                                    ' back to save the addresses.
                                    dsAddr.Tables(0).Columns.Add("HdnAddr", Type.GetType("System.String"))
                                    For i = 0 To dsAddr.Tables(0).Rows.Count - 1
                                        StrKeyid = dsAddr.Tables(0).Rows(i).Item("DirectorID")
                                        StrRet = objadd.FuncFetchAddDetail(strUnqID, StrKeyid, "CUS", "")
                                        ' CDbl makes the test numeric, so "-1" matches and a
                                        ' non-numeric status raises an exception that reaches the
                                        ' Catch.
                                        If CDbl(StrRet(0)) = -1 Then

                                            dssel = objTheDll.FnXMLToDS(StrRet(1), "")
                                            dssel.Tables(0).TableName = "ITEMDET"
                                            straddxml = objTheDll.FnXMLInAttrFrmt(dssel)
                                            dsAddr.Tables(0).Rows(i).Item("HdnAddr") = straddxml
                                        Else
                                            dsAddr.Tables(0).Rows(i).Item("HdnAddr") = ""
                                        End If


                                    Next
                                    strXml = objTheDll.FnXMLInAttrFrmt(dsAddr)
                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = strXml
                                End If

                                ' strbusnsdt was read from evBusnsDt in FnAssgnEvToStr, so this is
                                ' the same business date the other branches set.
                                dsobj.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt

                                ' Here the literal "Y" is passed where the other calls pass the
                                ' operating branch id.
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, _
                                                                       strOPRTN, "Y", "N", "N")
                                fntask(dsobj)
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, Strbrid, strcustid)
                                If StrRetLcl(0) = "-1" Then
                                    dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                                End If

                                Ret = objdal.FnGetDescFld(strUnqID, Strbrid, strcustid)

                                If Ret(0) = "-1" Then

                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "SAM_tCustDirectorAcctLink"
                                    dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("BrName").ColumnName = "DBrID"
                                    dsDesc.Tables("SAM_tCustDirectorAcctLink").Columns("CustomerName").ColumnName = "DCusID"

                                    If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DBrID") Then
                                        dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DBrID")
                                    End If
                                    If Not dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Contains("DCusID") Then
                                        dsobj.Tables("SAM_tCustDirectorAcctLink").Columns.Add("DCusID")
                                    End If


                                    dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DBrID")
                                    dsobj.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID") = dsDesc.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("DCusID")
                                End If
                                XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                ' The returned array is the last one the address loop received, so
                                ' both of its slots are overwritten here.
                                StrRet(0) = "-1"
                                StrRet(1) = XMLStr

                            End If
                        Else
                            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            ' Any unexpected validator code becomes V002, with the text "CODE"
                            ' appended to the resource message, and status "1".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objTheDll.FNReadResource("V002", "", "MSG") & "CODE", "")
                            StrRet(0) = "1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        End If
                    ' Draft reload: HDU_PK_ID names the stored draft, whose first cell holds a
                    ' saved screen XML. No draft rows gives status "0" with the current screen. An
                    ' empty key just echoes the screen back.
                    Case "G" '' "G" for an modified record in draft mode
                        Dim strDraftRet() As String
                        Dim dsnew As New DataSet
                        Dim dstemp As New DataSet
                        strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        If strPkid <> "" Then
                            strDraftRet = objDraft.FnGetDraft(strUnqID, strPkid)
                            dsnew = objTheDll.FnXMLToDS(strDraftRet(1), "")
                            If dsnew.Tables(0).Rows.Count = 0 Then
                                StrRet(0) = "0"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If
                            dstemp = objTheDll.FnXMLToDS(dsnew.Tables(0).Rows(0)(0), "")
                            ' The key is put back into the restored draft so a later "GC" save can
                            ' delete the draft by the same HDU_PK_ID.
                            dstemp.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPkid
                            fntask(dstemp)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dstemp, StrErrMsg)
                            ' The integer -1 is converted to the string "-1" on assignment to the
                            ' String array.
                            StrRet(0) = -1

                        Else
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = -1
                        End If
                        Return StrRet
                    Case "U" '' "U" for an unauthorised record fetch
                        ' strPkid was filled from HDU_PK_ID by FnAssgnEvToStr; a key of "-1"
                        ' produces message V017 and status "0".
                        If strPkid = "-1" Then
                            StrRet(0) = "0"

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            Return StrRet
                        Else
                            Dim strUnAuthRet() As String
                            Dim StrPkval As String
                            strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                            ' Any status other than "-1" from the unauthorised lookup returns
                            ' status "0" with the incoming screen.
                            strUnAuthRet = objuna.FnGETUnAuth(strUnqID, strPkid)
                            If strUnAuthRet(0) <> "-1" Then
                                StrRet(0) = "0"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                                Return StrRet
                            End If
                            ' The stored row is unwrapped twice as in the "1" path. Record status
                            ' is still looked up with Strbrid and strcustid, which were taken from
                            ' the incoming screen before dsobj was replaced.
                            dsobj = objTheDll.FnXMLToDS(strUnAuthRet(1), "")
                            Dim dsnew As New DataSet
                            dsnew = objTheDll.FnXMLToDS(dsobj.Tables(0).Rows(0)(0), "")

                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, _
                                                              strOPRTN, StrOprBrID, "N", "N")

                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, Strbrid, strcustid)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))

                            End If

                            StrPkval = objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = StrPkval
                            Return StrRet
                        End If

                    ' The validate button reverses the entry-screen logic: "0" is returned as is,
                    ' and "-1" becomes V017 with status "0". Only other codes go on to load the
                    ' grid from the live tables.
                    Case "V" '"V" For Validate button Click'
                        Dim dssup As New DataSet
                        Dim dt As New DataTable
                        Dim strGetRet() As String
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                        If StrLclRet(0) = "0" Then
                            Return StrLclRet
                        ElseIf StrLclRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        End If
                        strGetRet = objdal.Fngetdata(strUnqID, Strbrid, strcustid)


                        If strGetRet(0) = "-1" Then
                            dssup = objTheDll.FnXMLToDS(strGetRet(1), "")
                            dssup.Tables(0).TableName = "ITEMDET"
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssup)

                            strXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml")
                            dsAddr = objTheDll.FnXMLToDS(strXml, "")
                            dsAddr.Tables(0).Columns.Add("HdnAddr", Type.GetType("System.String"))
                            For i = 0 To dsAddr.Tables(0).Rows.Count - 1
                                StrKeyid = dsAddr.Tables(0).Rows(i).Item("DirectorID")
                                ' Addresses here come from FuncViewAddDetail rather than the fetch
                                ' variant used on the load path.
                                StrRet = objadd.FuncViewAddDetail(strUnqID, StrKeyid, "CUS", "")
                                If CDbl(StrRet(0)) = -1 Then

                                    dssup = objTheDll.FnXMLToDS(StrRet(1), "")
                                    dssup.Tables(0).TableName = "ITEMDET"
                                    straddxml = objTheDll.FnXMLInAttrFrmt(dssup)
                                    dsAddr.Tables(0).Rows(i).Item("HdnAddr") = straddxml
                                Else
                                    dsAddr.Tables(0).Rows(i).Item("HdnAddr") = ""
                                End If


                            Next
                            strXml = objTheDll.FnXMLInAttrFrmt(dsAddr)
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = strXml

                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, _
                                                      strOPRTN, StrOprBrID, "N", "N")
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, Strbrid, strcustid)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                            End If
                            ' strRetVal is a class field used only as staging for the outgoing
                            ' XML.
                            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "-1"
                            StrRet(1) = strRetVal(1)
                            Return StrRet
                        Else

                            ' No director rows gives process message P019 and status "1", with the
                            ' screen sent back unchanged.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", "en-US", "MSG"), "")

                            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                            StrRet(0) = "1"
                            StrRet(1) = XMLStr
                            Return StrRet
                        End If


                    ' History view: only validator code "1" continues; every other code becomes
                    ' V002 with status "0".
                    Case "H" 'History is fetched at record validate
                        Dim dssup, dstemp As New DataSet
                        Dim dt As New DataTable
                        Dim strHistRet() As String

                        objbl.ScrXmlSchema = _ScrXmlSchema

                        StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))

                        If StrLclRet(0) <> "1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objTheDll.FNReadResource("V002", "en-US", "MSG"), "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet
                        End If
                        ' FnGetHist is keyed by the HDU_PK_ID value and signals success with "1",
                        ' unlike the "-1" convention elsewhere.
                        strHistRet = objdal.FnGetHist(strUnqID, strPkid)
                        If strHistRet(0) = "1" Then
                            dssup = objTheDll.FnXMLToDS(strHistRet(1), "")
                            dssup.Tables(0).TableName = "ITEMDET"
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssup)

                            strXml = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml")
                            dsAddr = objTheDll.FnXMLToDS(strXml, "")
                            dsAddr.Tables(0).Columns.Add("HdnAddr", Type.GetType("System.String"))
                            For i = 0 To dsAddr.Tables(0).Rows.Count - 1
                                StrKeyid = dsAddr.Tables(0).Rows(i).Item("DirectorID")
                                ' History addresses come from FuncFetchAddDetail_H and fill
                                ' HdnAddr the same way as on the live path.
                                StrRet = objadd.FuncFetchAddDetail_H(strUnqID, StrKeyid, "CUS", "")
                                If CDbl(StrRet(0)) = -1 Then

                                    dssel = objTheDll.FnXMLToDS(StrRet(1), "")
                                    dssel.Tables(0).TableName = "ITEMDET"
                                    straddxml = objTheDll.FnXMLInAttrFrmt(dssel)
                                    dsAddr.Tables(0).Rows(i).Item("HdnAddr") = straddxml
                                Else
                                    dsAddr.Tables(0).Rows(i).Item("HdnAddr") = ""
                                End If

                            Next
                            strXml = objTheDll.FnXMLInAttrFrmt(dsAddr)
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = strXml

                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, _
                                                       strOPRTN, StrOprBrID, "N", "N")
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, Strbrid, strcustid)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0)("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0)("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0)("LstModDt"))
                            End If

                            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(1) = strRetVal(1)
                            StrRet(0) = "-1"
                            Return StrRet
                        Else
                            ' Without history rows the caller gets V017 and status "1".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            StrRet(0) = "1"
                            StrRet(1) = XMLStr
                            Return StrRet
                        End If
                End Select
                Return StrRet

            Catch ex As Exception
                ' Any error rolls back under strUnqID and rethrows; Finally closes the connection
                ' on every exit path, including the early returns.
                objDATxn.FuncRollbackTransaction(strUnqID)
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

#Region "Setting Data to DB"
        ''' <summary>
        ''' Write path for the save tags NC/MC/GC, draft save NF, authorise A and reject R. Each tag
        ''' runs its writes inside one ReadUncommitted transaction, decides commit or rollback from
        ''' the accumulated statuses, and returns a status plus the screen with messages.
        ''' AllowOverride is passed unchanged to the DAL insert calls.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            Try
                Dim Strpk As String
                Dim strXdoc As String
                Dim dsntst As New DataSet
                Dim temptbl As New DataTable
                Dim strKeyVal As String
                Dim tempdelvar As String = "N"
                Dim DelFlg As String = "Y"
                Dim dsdoc1, dsdoc2 As New DataSet
                ' Error marker for the save tags: any failed step sets it to "0", and only "-1"
                ' leads to a commit.
                Dim strKeyID As String = "-1"
                Dim strretval(2) As String
                Dim strchk1(2) As String
                Dim StrdirID As String
                Dim strDirKeyVal As String
                ' The class-level StrRet starts as success and keeps that value unless a branch
                ' replaces it.
                StrRet(0) = "-1"
                ' The field ds is parsed here to stamp HdnOprBrid from evBrId; NF returns this
                ' DataSet's XML.
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrid") = objBSGen.FnRtnEntColValue(ColnEntVar, "evBrId")

                StrOprBrID = ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrid")

                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' A snapshot of the whole screen taken before any branch edits dsobj; NF stores it
                ' as the draft body.
                strXML = objTheDll.FnDSToXML(dsobj)
                strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                Select Case strOPRTN 'CASE STATEMENT To Check Operator


                    Case "NC", "MC", "GC"

                        Dim insOprtn As String = "N"
                        Dim Seqstatus As String = "1"
                        Dim strpname As String
                        XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        ' The transaction starts before validation, so the validator and the later
                        ' inserts share one connection and transaction.
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
                        StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)
                        TxnFlag = True
                        If StrLclRet(0) = "-1" Then
                            ' The grid XML goes through a parse and re-serialise round trip, so
                            ' the DAL receives it in attribute format.
                            strXML = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml")
                            ds1 = objTheDll.FnXMLToDS(strXML, "")
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds1)
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            strscreenxml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            ' Validator code "-1" means both tables are inserted with operation
                            ' "N". A failure in either insert marks strKeyID "0" without stopping
                            ' the later steps.
                            StrLclRet = objdal.FnInsertDirDet(strUnqID, strScrID, strscreenxml, strLogDt, strUsrID, insOprtn, DelFlg, _
                                                              AllowOverride)
                            If StrLclRet(0) <> "-1" Then

                                strKeyID = "0"
                            End If

                            ' The director-details insert's message text replaces the accumulated
                            ' messages.
                            StrErrMsg = StrLclRet(1)


                            StrLclRet = objdal.FnInsDirLnk(strUnqID, strscreenxml, strLogDt, strUsrID, insOprtn, DelFlg, AllowOverride)
                            If StrLclRet(0) <> "-1" Then
                                strKeyID = "0"

                            End If

                            ' After saving, every grid row becomes Exist "Y" and GrdRecStatus "U",
                            ' so the screen copy kept for approval shows the rows as stored.
                            For i As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                                If ds1.Tables(0).Rows(i).Item("Exist") = "N" Then
                                    ds1.Tables(0).Rows(i).Item("Exist") = "Y"
                                End If


                                ds1.Tables(0).Rows(i).Item("GrdRecStatus") = "U"

                            Next
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds1)

                            strXML = objTheDll.FnDSToXML(dsobj)

                            ' A non-zero approval flag means the screen must wait in the
                            ' unauthorised store. If ParentMnuId is set and the parent is not
                            ' pending yet (fetch returns "0"), ParentXML is queued first and this
                            ' screen only after it succeeds.
                            strchk1 = objuna.FnChkApprv(strUnqID, strMnuID)

                            If strchk1(0) <> 0 Then
                                If _ParentMnuId <> "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, _ParentXML)
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, strXML)
                                            If StrLclRet(0) <> "-1" Then
                                                strKeyID = "0"


                                            End If
                                        Else

                                            strKeyID = "0"

                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, strXML)
                                        If StrLclRet(0) <> "-1" Then
                                            strKeyID = "0"


                                        End If


                                    End If
                                Else


                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, strXML)
                                    If StrLclRet(0) <> "-1" Then
                                        strKeyID = "0"


                                    End If


                                End If
                            End If

                            ' Whichever step ran last decides: the link insert when no approval is
                            ' needed, otherwise the last unauthorised insert.
                            If StrLclRet(0) <> "-1" Then
                                strKeyID = "0"

                            End If
                            If strKeyID = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                                StrRet(0) = "-1"

                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                StrRet(0) = "0"
                                StrLclRet(0) = "0"

                            End If
                        ElseIf StrLclRet(0) = "1" Then
                            ' Validator code "1" rewrites the stored rows: the links for this
                            ' branch and customer are deleted and re-inserted, and the director
                            ' details are inserted again. The flow then depends on the approval
                            ' setting and on whether the screen is already pending.
                            strXML = dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml")
                            ds1 = objTheDll.FnXMLToDS(strXML, "")
                            dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds1)

                            strchk1 = objuna.FnChkApprv(strUnqID, strMnuID)
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            StringXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            ' With no approval required, the tables are written directly and each
                            ' director's address is saved right away.
                            If strchk1(0) = "0" Then

                                StrLclRet = objdal.FnDelDirLnk(strUnqID, Strbrid, strcustid)
                                StrLclRet = objdal.FnInsDirLnk(strUnqID, StringXml, strLogDt, strUsrID, tempdelvar, DelFlg, AllowOverride)


                                strchk1 = objdal.FnInsertDirDet(strUnqID, strScrID, StringXml, strLogDt, strUsrID, tempdelvar, DelFlg, _
                                                                AllowOverride)
                                If StrLclRet(0) <> "-1" Or strchk1(0) <> "-1" Then
                                    strKeyID = "0"


                                End If


                                ' For each grid row, HdnAddr supplies the address XML and
                                ' DirectorID the key. For example, 3 rows set n to 3, and the loop
                                ' runs 0 to 2, because the bound is evaluated before n is reused
                                ' as the counter.
                                ds = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)(0), "")
                                ' strlogdate is reset to today's date in dd-MM-yyyy, the format
                                ' FnAssignAddsToDS expects when it reformats the approval date.
                                strlogdate = Format(Date.Now, "dd-MM-yyyy")
                                Dim n As Integer = ds.Tables(0).Rows.Count
                                If ds.Tables(0).Rows.Count > 0 Then

                                    For n = 0 To n - 1
                                        StrdirID = ds.Tables(0).Rows(n).Item("HdnAddr")
                                        strDirKeyVal = ds.Tables(0).Rows(n).Item("DirectorID")
                                        strXML = FnAssignAddsToDS("CUS", strDirKeyVal, "1", StrdirID, strlogdate, strUsrID, strOPRTN)
                                        ' Each address save replaces StrRet, so only the last
                                        ' call's result survives.
                                        StrRet = objadd.FuncSetToDB(strUnqID, strXML, "Y", "")
                                    Next
                                End If


                            Else
                                ' A pending check of "0" means nothing is queued yet. The tables
                                ' are written, rows are flagged Exist "Y", and the screen is
                                ' queued, with the same parent-first rule as above.
                                strchk1 = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)
                                If strchk1(0) = "0" Then
                                    StrLclRet = objdal.FnDelDirLnk(strUnqID, Strbrid, strcustid)

                                    StrLclRet = objdal.FnInsDirLnk(strUnqID, StringXml, strLogDt, strUsrID, tempdelvar, DelFlg, AllowOverride)

                                    strchk1 = objdal.FnInsertDirDet(strUnqID, strScrID, StringXml, strLogDt, strUsrID, tempdelvar, DelFlg, _
                                                                    AllowOverride)
                                    If StrLclRet(0) <> "-1" Or strchk1(0) <> "-1" Then
                                        strKeyID = "0"


                                    End If

                                    For i As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                                        If ds1.Tables(0).Rows(i).Item("Exist") = "N" Then
                                            ds1.Tables(0).Rows(i).Item("Exist") = "Y"
                                        End If

                                    Next


                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds1)

                                    strscreenxml = objTheDll.FnDSToXML(dsobj)
                                    If _ParentMnuId <> "" Then
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID)
                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, _ParentXML)
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, strscreenxml)
                                                If StrLclRet(0) <> "-1" Then
                                                    strKeyID = "0"


                                                End If
                                            Else
                                                strKeyID = "0"


                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                                strKeyID = "0"


                                            End If
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, strDispFields, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            strKeyID = "0"


                                        End If
                                    End If
                                    If StrLclRet(0) <> "-1" Then
                                        strKeyID = "0"

                                    End If

                                    ds = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)(0), "")
                                    strlogdate = Format(Date.Now, "dd-MM-yyyy")
                                    Dim n As Integer = ds.Tables(0).Rows.Count
                                    If ds.Tables(0).Rows.Count > 0 Then

                                        For n = 0 To n - 1
                                            StrdirID = ds.Tables(0).Rows(n).Item("HdnAddr")
                                            strDirKeyVal = ds.Tables(0).Rows(n).Item("DirectorID")
                                            strXML = FnAssignAddsToDS("CUS", strDirKeyVal, "1", StrdirID, strlogdate, strUsrID, strOPRTN)
                                            StrRet = objadd.FuncSetToDB(strUnqID, strXML, "Y", "")

                                        Next
                                    End If
                                Else
                                    ' The screen is already pending, so after the same table
                                    ' writes the queued copy is replaced through FnUpdateUnAuth
                                    ' instead of inserting a second one.
                                    StrLclRet = objdal.FnDelDirLnk(strUnqID, Strbrid, strcustid)
                                    StrLclRet = objdal.FnInsDirLnk(strUnqID, StringXml, strLogDt, strUsrID, tempdelvar, DelFlg, AllowOverride)

                                    strchk1 = objdal.FnInsertDirDet(strUnqID, strScrID, StringXml, strLogDt, strUsrID, tempdelvar, DelFlg, _
                                                                    AllowOverride)
                                    If StrLclRet(0) <> "-1" Or strchk1(0) <> "-1" Then
                                        strKeyID = "0"


                                    End If

                                    For i As Integer = 0 To ds1.Tables(0).Rows.Count - 1
                                        If ds1.Tables(0).Rows(i).Item("Exist") = "N" Then
                                            ds1.Tables(0).Rows(i).Item("Exist") = "Y"
                                        End If

                                    Next

                                    dsobj.Tables("TBLCONTROL").Rows(0).Item("GrdDirDetl_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds1)

                                    strscreenxml = objTheDll.FnDSToXML(dsobj)

                                    StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID, "", strscreenxml, _
                                                                              strUsrID, strlogdate)
                                    If StrLclRet(0) <> "-1" Then
                                        strKeyID = "0"

                                    End If

                                    ds = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)(0), "")
                                    strlogdate = Format(Date.Now, "dd-MM-yyyy")
                                    Dim n As Integer = ds.Tables(0).Rows.Count
                                    If ds.Tables(0).Rows.Count > 0 Then

                                        For n = 0 To n - 1
                                            StrdirID = ds.Tables(0).Rows(n).Item("HdnAddr")
                                            strDirKeyVal = ds.Tables(0).Rows(n).Item("DirectorID")
                                            strXML = FnAssignAddsToDS("CUS", strDirKeyVal, "1", StrdirID, strlogdate, strUsrID, strOPRTN)
                                            ' This branch passes strOPRTN to FuncSetToDB, while
                                            ' the direct-write branches pass an empty string.
                                            StrRet = objadd.FuncSetToDB(strUnqID, strXML, "Y", strOPRTN)

                                        Next
                                    End If


                                End If

                            End If
                            ' NC adds P006 and MC adds P001; GC gets neither success message.
                            If strOPRTN = "NC" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTheDll.FNReadResource("P006", "en-US", "MSG"), "")
                            End If
                            If strOPRTN = "MC" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", "en-US", "MSG"), "")


                            End If
                            ' Commit happens only if no write, link or queue step cleared
                            ' strKeyID; otherwise the branch rolls back and reports status "0".
                            If strKeyID = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)

                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                StrLclRet(0) = "0"

                            End If


                        Else
                            ' Any other validator code only appends V017; nothing is written.
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", "en-US", "MSG"), "")
                        End If
                        ' After a successful draft commit, the draft named by HDU_PK_ID is deleted
                        ' so it cannot be reloaded through "G".
                        If strOPRTN = "GC" And StrLclRet(0) = "-1" Then

                            objDraft.FnDeleteDraft(strUnqID, strPkid)
                        End If

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                        ' The save tags return StrLclRet, not the class-level StrRet, and leave
                        ' before the shared tail below.
                        Return StrLclRet
                    Case "NF"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
                        ' The draft stores the screen snapshot taken at entry under menu id,
                        ' screen key, operating branch and user, stamped with the dd-MM-yyyy log
                        ' date.
                        StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrID, "", strXML, strUsrID, strlogdate)
                        If StrRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", "en-US", "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                        End If

                        ' Commit follows the draft insert's status: "-1" commits, anything else
                        ' rolls back.
                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)

                        End If
                        'Authorisation
                    Case "A"
                        ' Authorisation: FnApprove codes map to messages. Code 1 approves and
                        ' writes, 2 gives P014, 3 P009, 4 P010 and 5 P007, and an approval failure
                        ' gives E001 with category ERROR.
                        Dim dss, dsupd, dsData As New DataSet
                        Dim dsGurante As New DataSet
                        Dim strAction As String
                        Dim intRecFound As Integer
                        Dim delval As String
                        Dim StrFlag As String
                        Dim strDelRet() As String
                        tempdelvar = "N"
                        intRecFound = 1
                        delval = "Y"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
                        TxnFlag = True

                        Dim strchk As String() = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrID, strUsrID, strlogdate)

                        If strchk(0) = "1" Then
                            dss = objTheDll.FnXMLToDS(strchk(1), "")
                            ' The approval result's first cell holds the pending screen XML. It
                            ' becomes DsMst, and dsupd starts as a copy of it.
                            DsMst = objTheDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                            dsupd = DsMst.Copy()

                            ' Each column after the first, in every table of the approval result,
                            ' is taken from row 0 and stamped on every row of dsupd's first table.
                            ' For example, a 4-column result table contributes columns 1 to 3.
                            For k As Integer = 0 To dss.Tables.Count - 1
                                For l As Integer = 1 To dss.Tables(k).Columns.Count - 1
                                    FnAssignToDS(dsupd, dss.Tables(k).Columns(l).ToString(), dss.Tables(k).Rows(0).Item(l))
                                Next
                            Next
                            strXML = objTheDll.FnDSToXML(dsupd)
                            ' The link update runs only if the director-details update succeeded,
                            ' so StrLclRet ends with the first failure.
                            StrLclRet = objdal.FnUpdDirDetl(strScrID, strUnqID, strXML, strLogDt, strUsrID, tempdelvar, intRecFound)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnUpdDirLnk(strScrID, strUnqID, strXML, strLogDt, strUsrID, tempdelvar, intRecFound)
                            End If
                            ' Addresses are saved from the pending screen's grid, so they follow
                            ' the approved version rather than the incoming screen.
                            dsupd = objTheDll.FnXMLToDS(DsMst.Tables("TBLCONTROL").Rows(0)("GrdDirDetl_GrdXml"), "")
                            Dim m As Integer = dsupd.Tables(0).Rows.Count
                            If dsupd.Tables(0).Rows.Count > 0 Then

                                For m = 0 To m - 1
                                    StrdirID = dsupd.Tables(0).Rows(m).Item("HdnAddr")
                                    strDirKeyVal = dsupd.Tables(0).Rows(m).Item("DirectorID")
                                    strXML = FnAssignAddsToDS("CUS", strDirKeyVal, "1", StrdirID, strlogdate, strUsrID, strOPRTN)
                                    StrRet = objadd.FuncSetToDB(strUnqID, strXML, "Y", strOPRTN)

                                Next
                            End If

                            strDelRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrID)

                            ' Commit needs both the table update and the removal of the pending
                            ' entry to succeed.
                            If StrLclRet(0) = "-1" And strDelRet(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                            End If
                            If StrLclRet(0) = "-1" And strDelRet(0) = "-1" Then
                                StrFlag = "P003"
                            Else
                                StrRet(0) = "0"
                                StrFlag = "E001"
                            End If
                        ElseIf strchk(0) = "2" Then
                            StrFlag = "P014"
                            ' Code "2" is treated as success for StrLclRet even though nothing is
                            ' written.
                            StrLclRet(0) = "-1"
                        ElseIf strchk(0) = "3" Then
                            StrFlag = "P009"
                        ElseIf strchk(0) = "4" Then
                            StrFlag = "P010"
                        ElseIf strchk(0) = "5" Then
                            StrFlag = "P007"
                        End If
                        ' E001 is filed under ERROR and every other code under PROCESS.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrFlag, IIf(StrFlag = "E001", "ERROR", "PROCESS"), objTheDll.FNReadResource(StrFlag, "en-US", "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsupd, StrErrMsg)
                    ' Reject: FnReject's first status slot is read directly. Both tables are then
                    ' updated with action "R", and each director's address is saved. Commit
                    ' requires the reject and the link update to have returned "-1".
                    Case "R"    'Reject
                        Dim stracn As String = "R"
                        Dim strchk, strupd, strdel As String
                        Dim intRecFound As Integer = 0
                        Dim strdelvar As String = "N"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
                        TxnFlag = True
                        StringXml = objTheDll.FnDSToXML(dsobj)
                        strchk = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrID)(0)
                        StrLclRet = objdal.FnUpdDirDetl(strScrID, strUnqID, StringXml, strLogDt, strUsrID, stracn, intRecFound)
                        ' This result replaces the details update's result, so only the link
                        ' update's status is tested below.
                        StrLclRet = objdal.FnUpdDirLnk(strScrID, strUnqID, StringXml, strLogDt, strUsrID, stracn, intRecFound)

                        ds = objTheDll.FnXMLToDS(dsobj.Tables("TBLCONTROL").Rows(0)(0), "")
                        Dim m As Integer = ds.Tables(0).Rows.Count
                        If ds.Tables(0).Rows.Count > 0 Then

                            For m = 0 To m - 1
                                StrdirID = ds.Tables(0).Rows(m).Item("HdnAddr")
                                strDirKeyVal = ds.Tables(0).Rows(m).Item("DirectorID")
                                strXML = FnAssignAddsToDS("CUS", strDirKeyVal, "1", StrdirID, strlogdate, strUsrID, strOPRTN)
                                StrRet = objadd.FuncSetToDB(strUnqID, strXML, "Y", strOPRTN)

                            Next
                        End If

                        If StrLclRet(0) = "-1" And strchk = "-1" Then

                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", "en-US", "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                            If StrLclRet(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                                ' After a successful commit, StrLclRet(0) is set to "0".
                                StrLclRet(0) = "0"
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)

                            End If
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTheDll.FNReadResource("E001", "en-US", "MSG"), "")
                        End If

                End Select
                ' For NF, A and R, slot 1 is rebuilt here from dsobj with all messages collected.
                ' The returned StrRet is whatever array the branch last assigned to it, such as
                ' the draft insert or the last address save.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                Return StrRet
            Catch ex As Exception
                ' Only rolls back if a transaction was started; the connection is closed in every
                ' case.
                If TxnFlag = True Then

                    objDATxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
#End Region

#Region "Fncall from UI events"

        ''' <summary>
        ''' Responds to a control event on the screen: it parses the XML into ds, sets its own
        ''' session fields and connection, runs the lookup for the named control, and returns the
        ''' updated screen. Unhandled controls return status "-1" with the screen unchanged.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
            Try
                Dim dsled As New DataSet
                Dim dsaddr As New DataSet
                Dim dssup As New DataSet
                Dim StrRet(2) As String
                Dim str_Mode As String
                Dim strmsg As String
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)

                str_Mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = Format(CDate(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")), "MM-dd-yyyy")
                strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strcustid = ds.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("CusID")
                strCusId = ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirCustID")
                ' The connection key is built from menu id, user id and date-time without going
                ' through FnAssgnEvToStr.
                strUnqID = strMnuID & strUsrID & strDtTime
                strConn = objBConfg.GetCnStr
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                ' Incoming task rows are cleared so none are sent back with the reply.
                ds.Tables("TBLOMTASK").Rows.Clear()

                ' The director id lookup uses the branch from the link row. If the reply has no
                ' tables, V025 is reported against the DirectorID caption with status "1". A found
                ' row (msg "1") fills DirCustID, DirLName and the address XML. An empty table or
                ' another msg changes nothing.
                If ctrlname = "TXTDirectorID" And Eventname = "TextChanged" Then
                    Dim stradd As String
                    Dim acctid As String
                    'For Customer Information branch id accountid fields to be made autofill
                    stradd = ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirectorID")
                    Strbrid = ds.Tables("SAM_tCustDirectorAcctLink").Rows(0).Item("BrID")
                    If stradd <> "" Then
                        strsel = objdal.FnfetchDirDetl(strUnqID, stradd, Strbrid)
                        dsled = objTheDll.FnXMLToDS(strsel(1), "")
                        If dsled.Tables.Count > 0 Then
                            If dsled.Tables(0).Rows.Count > 0 Then
                                If dsled.Tables(0).Rows(0).Item("msg") = "1" Then
                                    ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirCustID") = dsled.Tables(0).Rows(0).Item("DirCustID")
                                    ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirLName") = dsled.Tables(0).Rows(0).Item("DirLName")

                                    StrRet = objadd.FuncFetchAddDetail(strUnqID, stradd, "CUS", "")
                                    ' Any address status other than "0" is treated as data; the
                                    ' rows are renamed ITEMDET and stored as attribute XML in
                                    ' SAM_tAddDetl.ADDRESS.
                                    If StrRet(0) <> "0" Then
                                        dsaddr = objTheDll.FnXMLToDS(StrRet(1), "")
                                        dsaddr.DataSetName = "NewDataSet"
                                        dsaddr.Tables(0).TableName = "ITEMDET"
                                        strXML = objTheDll.FnXMLInAttrFrmt(dsaddr)
                                        ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = strXML
                                    Else

                                        ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = ""
                                    End If
                                End If
                            End If
                        Else
                            ' The field caption is read from ScrXmlCaption and put into the V025
                            ' resource text through FnAssgnMsgParam.
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tDirectorDetl", "DirectorID")
                            strerrmsg1 = objTheDll.FNReadResource("V025", "en-US", "MSG")
                            strmsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strmsg, "")
                            StrRet(0) = "1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                            Return StrRet
                        End If
                    End If
                End If
                ' Customer lookup: msg "-1" copies the customer id into DirectorID and takes the
                ' surname from MemLName and the address. Msg "1" still copies the id but reports
                ' V023. Any other msg reports V025 against the DirCustID caption.
                If ctrlname = "TXTDirCustID" And Eventname = "TextChanged" Then
                    Dim introarow As Integer
                    Dim strnew As String
                    Dim strnws As DataSet
                    strCusId = ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirCustID")

                    If strCusId <> "" Then

                        StrLclRet = objdal.FnFetchCusdet(strUnqID, strCusId)

                        dsnew = objTheDll.FnXMLToDS(StrLclRet(1), "")
                        introarow = dsnew.Tables(0).Rows.Count - 1

                        If introarow >= 0 Then
                            If dsnew.Tables(0).Rows(0).Item("msg") = "-1" Then
                                ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirectorID") = strCusId
                                ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirLName") = dsnew.Tables(0).Rows(0).Item("MemLName")
                                StrRet = objadd.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                                If StrRet(0) <> "0" Then
                                    dsaddr = objTheDll.FnXMLToDS(StrRet(1), "")
                                    dsaddr.DataSetName = "NewDataSet"
                                    dsaddr.Tables(0).TableName = "ITEMDET"
                                    strXML = objTheDll.FnXMLInAttrFrmt(dsaddr)
                                    ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = strXML
                                Else

                                    ds.Tables("SAM_tAddDetl").Rows(0).Item("ADDRESS") = ""
                                End If
                            ElseIf dsnew.Tables(0).Rows(0).Item("msg") = "1" Then
                                ds.Tables("SAM_tDirectorDetl").Rows(0).Item("DirectorID") = strCusId
                                StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tDirectorDetl", "DirectorID")
                                strerrmsg1 = objTheDll.FNReadResource("V023", "en-US", "MSG")
                                strmsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsg, "")
                                StrRet(0) = "1"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                objDATxn.FuncCloseConnection(strUnqID)
                                Return StrRet
                            Else
                                StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tDirectorDetl", "DirCustID")
                                strerrmsg1 = objTheDll.FNReadResource("V025", "en-US", "MSG")
                                strmsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V025", "VALIDATION", strmsg, "")
                                StrRet(0) = "1"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                                Return StrRet
                            End If
                        End If
                    End If
                End If
                ' Only the control name is compared case-insensitively; the event name must match
                ' exactly.
                If UCase(ctrlname) = "BTNHIDDEN" And Eventname = "ServerClick" Then
                    StrRet(0) = "-1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                    Return StrRet
                End If
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Adds two task rows for the director id controls, chosen by TBLCONTROL.Exist. "Y" enables
        ''' them, and "N" disables the id box and moves focus to TXTDirCustID. Any other value adds
        ''' no rows. The DataSet is changed in place, and no value is returned.
        ''' </summary>
        Public Function fntask(ByVal ds As DataSet) As DataSet
            Try
                If ds.Tables("TBLCONTROL").Rows(0).Item("Exist") = "Y" Then
                    FnTaskGroup(ds, "TXTDirectorID", "y"c, "y"c, "n"c, "n"c, "n"c, "", True)
                    FnTaskGroup(ds, "TTFTXTDirectorID", "Y"c, "y"c, "n"c, "n"c, "n"c, "", True)

                ElseIf ds.Tables("TBLCONTROL").Rows(0).Item("Exist") = "N" Then
                    FnTaskGroup(ds, "TXTDirectorID", "n"c, "y"c, "n"c, "n"c, "n"c, "TXTDirCustID", True)
                    FnTaskGroup(ds, "TTFTXTDirectorID", "n"c, "y"c, "n"c, "n"c, "n"c, "", True)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
#Region "Delete Data from DB"
        Public Function FnDeleteFrmDB(ByVal strXML As String)
            Try
                StrRet(0) = "-1"
                FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUncommitted)
                TxnFlag = True
                Select Case strOPRTN

                    Case "D"
                        objbl.ScrXmlSchema = _ScrXmlSchema

                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet(0) = objdal.FnDirDetlAppChk(strUnqID, Strbrid, strcustid)
                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelDirDtl(strUnqID, strMnuID, strXML, strOPRTN, Strbrid, strcustid, strLang)
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else

                            StrLclRet(0) = objdal.FnDirDtlseditChk(strUnqID, Strbrid, strcustid)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If StrLclRet(0) = "-1" Then

                                    StrLclRet = objdal.FnDelDirDtl(strUnqID, strMnuID, strXML, strOPRTN, Strbrid, strcustid, strLang)

                                    If StrLclRet(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")

                                    Else
                                        StrErrMsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If
                                End If
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V099", "PROCESS", objTheDll.FNReadResource("V099", strLang, "MSG"), "")
                            End If
                        End If
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                        StrRet(0) = StrLclRet(0)
                End Select
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg)

                StrRet(1) = StrLclRet(1)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strUnqID)
                End If
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "Task Group"
        ''' <summary>
        ''' Writes one TBLOMTASK row of display instructions for a control. Arguments that are
        ''' omitted become empty strings. A String argument compares equal to Nothing when empty, so
        ''' "" for FocusToCtlID also yields an empty string.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                 ByVal CtlID As String, _
                                 Optional ByVal yRnEnable As Char = Nothing, _
                                 Optional ByVal yRnVisible As Char = Nothing, _
                                 Optional ByVal yRnReadOnly As Char = Nothing, _
                                 Optional ByVal yRnRowHide As Char = Nothing, _
                                 Optional ByVal yRnClearCtl As Char = Nothing, _
                                 Optional ByVal FocusToCtlID As String = Nothing, _
                                 Optional ByVal IsNewDataRow As Boolean = False)
            Try

                ' IsNewDataRow True moves the index one past the last row and appends a row; for
                ' example, 2 existing rows give index 2. False overwrites the last row, so an
                ' empty table then fails on index -1.
                Dim RowIndex As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim drRow As DataRow

                If IsNewDataRow = True Then
                    RowIndex = RowIndex + 1

                    If dsTask.Tables("TBLOMTASK").Rows.Count <= RowIndex Then
                        drRow = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(drRow)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(RowIndex)("CTLID") = CtlID

                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("ENABLE") = ""
                End If

                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("VISIBLE") = ""
                End If

                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("READONLY") = ""
                End If

                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("CLEARCTL") = ""
                End If

                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowIndex)("FOCUSTOCTRL") = ""
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

#Region "Properties.."

        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property
        Dim _ParentScrId As String

        ''' <summary>
        ''' When set, FnSetToDB queues the parent screen (ParentXML) in the unauthorised store under
        ''' this menu id before queueing this screen.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property
        Dim _ParentMnuId As String
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property
        Dim _ParentXML As String

#End Region
        ''' <summary>
        ''' Parses the screen into Coln and a new DS and fills the shared session fields, the
        ''' connection key, the screen key and the HDU_PK_ID. Every entry point except FnInitPage
        ''' and FnCallFrmUIEvent calls it before opening its connection. Entity values are read from
        ''' ColnEntVar, which is the collection all callers pass in.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                DS = New DataSet
                Dim dsent As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)

                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strbusnsdt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strlogdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' The same log date is kept in two forms: strlogdate as dd-MM-yyyy for the
                ' unauthorised and draft stores, and strLogDt as MM-dd-yyyy for the DAL writes.
                strlogdate = Format(CDate(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")), "dd-MM-yyyy")
                strLogDt = Format(CDate(objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")), "MM-dd-yyyy")
                strTblName = DS.Tables(0).TableName
                ' Spaces are stripped so the key is one token; for example, "M1", "U7" and "10 30"
                ' give "M1U71030".
                strUnqID = strMnuID & strUsrID & strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                strConn = objBConfg.GetCnStr
                ' Branch and customer ids are read by position from the first table's first row.
                Strbrid = DS.Tables(0).Rows(0).Item("BrID")
                strcustid = DS.Tables(0).Rows(0).Item("CusID")
                strDispFields = DS.Tables("SAM_tDirectorDetl").Rows(0).Item("DirLName")
                ' For example, branch "B1" and customer "C100" give the key "B1|C100".
                strScrMVal = Strbrid & "|" & strcustid
                strPkid = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strscreenxml = objTheDll.FnDSToXML(DS)
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sets one string column to the same value on every row of the first table, adding the
        ''' column first if needed. With zero rows, only the column is added.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                Dim i As Integer

                If Not DSet.Tables(0).Columns.Contains(ItmName) Then
                    DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                End If

                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Prepares one director's address XML for objadd.FuncSetToDB by stamping audit columns for
        ''' the operation, then PURPOSE, ID and SUBID on every row. The NC/GC test reads the
        ''' strOPRTN field, and the other tests read Oprtn; in this class both receive strOPRTN.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                             ByVal strAddsXml As String, ByVal AccessdDt As String, _
                                                ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim CreatDt As String
                Dim dsAdd As New DataSet
                Dim StrArr(2) As String
                Dim temptbl As New DataTable


                dsAdd = objTheDll.FnXMLToDS(strAddsXml, "")
                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    StrArr = objuna.FnChkApprv(strUnqID, strMnuID)
                    ' With no approval required ("0"), new addresses are marked auto-approved.
                    ' Otherwise they wait with APPROVE "N" and SENDTOEDIT "Y".
                    If StrArr(0) = "0" Then

                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt)
                        FnAssignToDS(dsAdd, "APPROVE", "Y")
                        FnAssignToDS(dsAdd, "REJECT", "N")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                    Else
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsAdd, "APPROVE", "N")
                        FnAssignToDS(dsAdd, "REJECT", "")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "Y")
                    End If

                    FnAssignToDS(dsAdd, "CRTDBY", AccessdBy)
                    FnAssignToDS(dsAdd, "CRTDDT", AccessdDt)

                Else
                    ' On a modify, an address whose first row has STATUS "I" gets creation stamps;
                    ' other modified addresses get last-modified stamps.
                    If Oprtn = "MC" And dsAdd.Tables(0).Rows(0).Item("STATUS") = "I" Then
                        FnAssignToDS(dsAdd, "CRTDBY", AccessdBy)
                        FnAssignToDS(dsAdd, "CRTDDT", AccessdDt)
                    Else
                        If Oprtn = "MC" Then
                            FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy)
                            FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt)
                        ElseIf Oprtn = "A" Then

                            StrArr = objuna.FnChkApprv(strUnqID, strMnuID)
                            If StrArr(0) = "0" Then

                                FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto")
                                FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt)
                                FnAssignToDS(dsAdd, "APPROVE", "Y")
                                FnAssignToDS(dsAdd, "REJECT", "N")
                                FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                            Else
                                FnAssignToDS(dsAdd, "LSTAPPRVDBY", AccessdBy)
                                ' AccessdDt arrives as dd-MM-yyyy and is rewritten as MM-dd-yyyy,
                                ' swapping day and month, before it is stored as the approval
                                ' date.
                                CreatDt = Format(Date.ParseExact(AccessdDt, "dd-MM-yyyy", Nothing), "MM-dd-yyyy")
                                FnAssignToDS(dsAdd, "LSTAPPRVDDT", CreatDt)
                                FnAssignToDS(dsAdd, "APPROVE", "Y")
                                FnAssignToDS(dsAdd, "REJECT", "N")
                                FnAssignToDS(dsAdd, "SENDTOEDIT", "N")
                            End If
                        End If
                    End If
                End If
                ' Tags that match none of the cases above, such as "R", only receive these three
                ' identifying columns.
                FnAssignToDS(dsAdd, "PURPOSE", Purp)
                FnAssignToDS(dsAdd, "ID", KeyFldID)
                FnAssignToDS(dsAdd, "SUBID", SubID)

                ' The result is also left in the strXML field, which the calling loops then pass
                ' on.
                strXML = objTheDll.FnXMLInAttrFrmt(dsAdd)
                Return strXML
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Schema XML handed to the parser, the validator and the DAL; set it before calling any
        ''' entry point.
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
        ''' Caption XML that supplies field names for validation messages.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

    End Class
End Namespace
