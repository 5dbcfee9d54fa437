' Backs a screen that maintains preference-investment records, keyed by the short description
' InvShrtDescr. Each call turns the screen XML into a DataSet plus an entity collection
' (ColnEntVar), acts on them, and returns a string array whose slot 0 is a status ("-1" on
' success, "0" or another code otherwise) and whose slot 1 is the re-serialized screen XML with
' any messages. FnSetToDB writes: by the evOprtnTag code it inserts or updates through the DAL,
' queues changes for authorization, saves drafts, or rejects and approves queued entries, all
' inside one transaction that it commits or rolls back. FnFetchFrmDB reads the current row, a
' queued entry, a draft or a history row, and stamps record-status values into the entity
' collection. Both open a connection keyed by menu id, user id and timestamp and close it in
' Finally. ScrXmlSchema and ScrXmlCaption are read by each call, and ParentMnuId and ParentXML by
' the commit paths, so they should be set first.
Namespace CUS.OM
''' <summary>
''' Every public call overwrites the shared fields (ds, ColnEntVar, struniqueid, the string arrays
''' and the rest), so concurrent calls on one instance would mix their values.
''' </summary>
Public Class clsCUSPrefInvestments
#Region "================== Declarations =================="
    '++ [Bkgnd COMPONENT] Parameter Components Start
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    '++ [Bkgnd COMPONENT] Parameter Components End

    '++ [Bkgnd BL Class Component] Start
    Private objBL As New WELNONO.CUS.BL.clsBl_PrefInvestments
    '++ [Bkgnd BL Class Component] Start

    '++ [Bkgnd DAL Class Component] Start
    Private objdal As New WELNONO.CUS.DAL.clsDAL_PrefInvestments
    '++ [Bkgnd DAL Class Component] Start

    '++ [Bkgnd COMPONENT] Parameter Components End
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    '++ [Config Component] End

    '++ [UnAuth Components] Start
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    '++ [UnAuth Components] End

    '++ [UnAuth Components] Start
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    '++ [UnAuth Components] End

    '++ [TTDeveloper Components] Start

    '++ [Rules COMPONENT] Start
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    '++ [Rules COMPONENT] End

    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    '++ [WELNONOGEN] - emtrnclmn.tt - Static Snippets Start 

    '++ [Rules COMPONENT] Start
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    '++ [Rules COMPONENT] End 

    '++ [TTXMLMessage COMPONENT] Start
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    '++ [TTXMLMessage COMPONENT] End 

    '++ [TTDeveloper Components] End 

    Private objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip

    Private Returnval As String
    Private strFetch, strerrmsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String, strconn As String
    ''' <summary>
    ''' Each array has upper bound 2, so it has three slots; the code uses slot 0 as the status and
    ''' slot 1 as the XML or message payload. StrRet also takes the results of draft deletion and
    ''' queue lookups, so StrLclRet keeps the status that decides the commit.
    ''' </summary>
    Private StrRet(2), strScreen, StrLclRet(2), StrLRet(2) As String

    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Key for the connection and transaction held by objtxn. Every objtxn, DAL, draft and queue
    ''' call within one request passes this same value, and FnSetToDB and FnFetchFrmDB rebuild it at
    ''' their start.
    ''' </summary>
    Private struniqueid As String
    Private strScrMnVal, strScrMnVal1 As String
    Private strmode As String
    Private strapprove As String
    Private mode As String
    Private strlang As String
    Private strtxnflag As String
    Private strScrChangXML As String
    Private strPKID As String
    Private strCrtdDtTm As String
    Private strscreenxml As String
    Private strMsgID As String
    Private strDispFields As String
    Private strmnuid As String
    Private StrOprBrID As String
    '++ Tran Begin
    Private passval As String
    Private IT As Int32
    ''' <summary>
    ''' Set only in the NC/GC commit path, when a queue insert or the draft deletion returns "0"; a
    ''' True value forces a rollback and a "0" status.
    ''' </summary>
    Private EFlag As Boolean
    Private tranmode1 As Boolean, tranmode2 As Boolean

    ''' <summary>
    ''' Copy of ds that gains LSTMODDT and LSTMODBY columns before a direct insert or update.
    ''' </summary>
    Private dsby As New DataSet
    Private ds1 As New DataSet
    Private dssupd As New DataSet
    Private ds As New DataSet
    Private dsreturn As DataSet
    Private Dsparam As New DataSet
    Private dsdraft As New DataSet
    '++ [UnAuth Components] End

    '++ [USR Components] Start
    Private dss As New DataSet, dss1 As New DataSet, dshdr As New DataSet, DsSel As New DataSet, dssnew As New DataSet
    '++ [USR Components] End
    '++ [WELNONOGEN] - emtrnclmn.tt - Static Snippets End 

    Private colparam As Collection
    '++ Component Parameters Start
    Private ColnEntVar() As Collection
    ''' <summary>
    ''' When not empty, the NC/GC and MC commit paths first look up the record under this parent
    ''' menu. If that lookup returns "0", they queue a parent entry carrying _ParentXML before
    ''' queuing this screen's own entry.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
#End Region

    '++ Page Initialize Start

    Public Function FnInitPage(ByVal strXml As String) As String()
        ' Parses the incoming XML twice: once against _ScrXmlSchema into ColnEntVar and objDsXml,
        ' and once into dshdr, whose first row supplies evBrId. The status is "-1" unless a step
        ' throws, and the exception is rethrown unchanged.
        Try
            Dim objDsXml As New DataSet
            ' This local array hides the StrRet field, so the field keeps whatever an earlier call
            ' left in it.
            Dim StrRet(2) As String
            objDsXml.DataSetName = "DETAIL"
            '++ Upd XML
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, objDsXml, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, objDsXml, strerrmsg)
            ' Copies the operating branch into TBLCONTROL.HdnOprBrId so the returned XML carries
            ' it; TBLCONTROL and dshdr's first table must each have a row, or Rows(0) throws.
            objDsXml.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = dshdr.Tables(0).Rows(0).Item("evBrId")
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, objDsXml, strerrmsg)
            Return (StrRet)
        Catch
            Throw
        End Try
    End Function
    '++ Page Initialize End 

    '++ Set to DB Ent Start
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        '++ Right Checking Start
        Try

            ' Refills ds and ColnEntVar from the screen XML; every entity lookup and table read
            ' below depends on this step running first.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            ' HDU_PK_ID identifies the draft row; only the GC path (draft delete) and the GF path
            ' (draft update) use it.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")


            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")


            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")



            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' InvDescr becomes the display text stored with drafts and queue entries.
            ' InvShrtDescr, read below into strScrMnVal, is the record key passed to every queue
            ' call.
            strDispFields = ds.Tables("CUS_tPrefInvestments").Rows(0).Item("InvDescr")


            ' Example: menu "M12", user "U7" and evDateTime "01 02 03" concatenate to "M12U701 02
            ' 03", and removing the spaces gives the key "M12U7010203".
            struniqueid = strmnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")


            passval = objTDll.FnDSToXML(ds)

            ' Writes the branch from the entity collection into the control table, so both the
            ' reply and any stored copy of the screen carry it.
            ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID
            strScrMnVal = ds.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr")
            strconn = objBbkConfig.GetCnStr
            ' Opens a connection and then a ReadCommitted transaction, both under struniqueid.
            ' Every later commit, rollback and close names the same key.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)


            ' Insert path. The business layer first checks the short description. Status "0"
            ' returns its message at once, with no commit or rollback here, and only the Finally
            ' block closes the connection. Status "-1" continues with the insert.
            If mode = "NC" Or mode = "GC" Then


                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnChkInsIShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return (StrLclRet)
                ElseIf StrLclRet(0) = "-1" Then

                    strtxnflag = "Y"
                    EFlag = False
                    ' FnChkApprv decides by menu. "0" means the row is inserted directly. Any
                    ' other value means the row is inserted and also queued for authorization.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)

                    If StrLclRet(0) = "0" Then

                        strapprove = "0"
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        ' The DAL gets the request XML as received; its slot 1 message becomes
                        ' strerrmsg and is embedded in the reply.
                        StrLclRet = objdal.FuncCUS_sInsPrefInvest(struniqueid, strXml, allowoverride)
                        strerrmsg = StrLclRet(1)
                    Else

                        StrLclRet = objdal.FuncCUS_sInsPrefInvest(struniqueid, strXml, allowoverride)

                        strerrmsg = StrLclRet(1)

                        ' The serialized screen becomes the stored XML of this screen's queue
                        ' entry.
                        strscreenxml = objTDll.FnDSToXML(ds)

                        If _ParentMnuId <> "" Then


                            ' If this lookup under the parent menu returns "0", a parent entry is
                            ' inserted with _ParentXML, and this screen's own entry is inserted
                            ' only when that parent insert returns "-1". Any other lookup result
                            ' skips the parent and inserts only this screen's entry.
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)

                            If (StrLclRet(0) = "0") Then

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)

                                ' A "0" from a queue insert sets EFlag, which overrides the last
                                ' status when the commit is decided below.
                                If (StrLclRet(0) = "0") Then
                                    EFlag = True
                                End If

                                If (StrLclRet(0) = "-1") Then

                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)

                                    If (StrLclRet(0) = "0") Then
                                        EFlag = True
                                    End If
                                End If


                            Else


                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If (StrLclRet(0) = "0") Then
                                    EFlag = True
                                End If
                            End If

                        Else


                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If (StrLclRet(0) = "0") Then
                                EFlag = True
                            End If
                        End If

                    End If
                    ' For GC, the draft row strPKID is deleted in the same transaction. Its result
                    ' goes into StrRet, so the insert or queue status in StrLclRet still decides
                    ' the commit unless the delete returns "0".
                    If mode = "GC" Then

                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrRet(0) = "0" Then
                            EFlag = True
                        End If

                    End If

                    ' EFlag is tested first, so a "0" from a queue insert or the draft delete
                    ' rolls back even when the last call returned "-1". Otherwise "-1" commits and
                    ' anything else rolls back.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                        StrLclRet(0) = "0"
                    ElseIf StrLclRet(0) = "-1" Then
                        objtxn.FuncCommitTransaction(struniqueid)
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                    End If
                    ' At this point strerrmsg holds the DAL's message, and it is embedded in the
                    ' returned XML.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ' This branch returns "-1" after a commit and "0" after a rollback.
                    Return (StrLclRet)


                End If

            ElseIf mode = "MC" Then

                ' Modify path. There is no business-layer check here; when FnChkApprv returns "0",
                ' the row is updated directly.
                objdal.ScrXmlSchema = _ScrXmlSchema

                strtxnflag = "Y"
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy
                    FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                    StrLclRet = objdal.FuncCUS_sUpdPrefInvest(struniqueid, strXml, allowoverride)

                Else

                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' A lookup result of "0" updates the table and then queues the change, under
                    ' the parent first when ParentMnuId is set. Any other value leaves the table
                    ' alone and rewrites the queue entry through FnUpdateUnAuth.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)

                    If StrRet(0) = "0" Then

                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        StrLclRet = objdal.FuncCUS_sUpdPrefInvest(struniqueid, strXml, allowoverride)


                        ' Queue entries are written only after the table update returns "-1";
                        ' otherwise StrLclRet keeps the update's status and the transaction rolls
                        ' back.
                        If StrLclRet(0) = "-1" Then
                        If _ParentMnuId <> "" Then


                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)

                            If (StrLclRet(0) = "0") Then

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)

                                ' No EFlag is used in this path: the status of the last queue call
                                ' flows straight into the commit decision below.
                                If (StrLclRet(0) = "-1") Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                End If
                            Else

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)

                            End If
                        Else

                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)

                        End If
                        End If
                    Else

                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)


                    End If
                End If

                ' A "-1" status appends message P001 and any other status appends E001, with the
                ' text read from resources for en-US. The message list is then embedded in the
                ' returned XML.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")

                    StrLclRet(1) = strerrmsg

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    StrLclRet(0) = "-1"
                Else

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")


                    StrLclRet(1) = strerrmsg

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)


                End If

                ' Commits only on "-1"; the status returned to the caller matches what was done
                ' with the transaction.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return (StrLclRet)


            ElseIf mode = "NF" Then

                ' Draft save. The whole serialized screen is stored as a draft under the screen id
                ' and short description; there is no approval check and no table write.
                strscreenxml = objTDll.FnDSToXML(ds)
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    ' Draft messages use the user's browser language from evUsrBrwLang, not en-US.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")

                    StrLclRet(1) = strerrmsg

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    StrLclRet(0) = "-1"
                Else

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")


                    StrLclRet(1) = strerrmsg


                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If


                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If


                Return (StrLclRet)
            ElseIf mode = "GF" Then

                strscreenxml = objTDll.FnDSToXML(ds)
                ' Rewrites the existing draft identified by strPKID with the current screen XML
                ' and display text; success appends P005, as for a new draft.
                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")

                    StrLclRet(1) = strerrmsg

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    StrLclRet(0) = "-1"
                Else

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")


                    StrLclRet(1) = strerrmsg


                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If


                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                Return (StrLclRet)
            ElseIf mode = "R" Then
                strtxnflag = "Y"
                ' Reject. The queue entry for this key is rejected first, and the table row is
                ' updated from strXml only if that returns "-1". A failure at either step leaves a
                ' non "-1" status, which rolls back.
                StrLclRet = objuna.FnReject(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                If StrLclRet(0) = "-1" Then StrLclRet = objdal.FuncCUS_sUpdPrefInvest(struniqueid, strXml, allowoverride)
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")

                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")

                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                Return (StrLclRet)

            ElseIf mode = "A" Then


                strtxnflag = "Y"
                ' FnApprove returns "1" together with the queued data, or "2" to "5" for outcomes
                ' mapped to messages below. strMsgID stays E001 for every other status.
                StrLclRet = objuna.FnApprove(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                strMsgID = "E001"

                If StrLclRet(0) = "1" Then

                    ' Row 0 of the returned table holds the queued screen XML in column 0 and
                    ' extra values in the other columns. ds is replaced by the parsed screen, and
                    ' each other column is then added to it by name; for columns 0 to 3 the loop
                    ' runs for 1, 2 and 3.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")

                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                    ds = ds1.Copy

                    Dim i_app As Integer
                    For i_app = 1 To dssupd.Tables(0).Columns.Count - 1

                        FnAssignToDS(ds, dssupd.Tables(0).Columns(i_app).ToString(), dssupd.Tables(0).Rows(0).Item(i_app))
                    Next

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' The update still receives the request XML strXml, and its status is what the
                    ' queue deletion check on the next line may override.
                    StrLclRet = objdal.FuncCUS_sUpdPrefInvest(struniqueid, strXml, allowoverride)
                    ' The queue entry is deleted whatever the update returned; a failed delete
                    ' fails the approval.
                    If objuna.FnDeleteUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)(0) <> "-1" Then StrLclRet(0) = "0"

                    ' P003 is chosen only when both the update and the queue deletion ended in
                    ' "-1".
                    If StrLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    End If


                ElseIf StrLclRet(0) = "2" Then
                    ' Status "2" is turned into "-1", so it commits with message P014. Statuses
                    ' "3", "4" and "5" keep their codes and roll back with P007, V040 or P008.
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"
                End If

                ' The message type is ERROR only for E001 and PROCESS for every other id.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, IIf(strMsgID = "E001", "ERROR", "PROCESS"), objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If


                ' When the status was "1", ds here is the approved queued screen; otherwise it is
                ' the incoming request.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return (StrLclRet)
            End If
        Catch
            ' Any exception rolls back the transaction for struniqueid and is rethrown. Finally
            ' then closes the connection, and it also runs after each early Return above.
            objtxn.FuncRollbackTransaction(struniqueid)

            Throw

        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function
    '++ Set to DB Ent End
    '++ Fetch from DB Ent Start
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        ' Reads without a transaction: a connection is opened and then closed in Finally.
        ' evOprtnTag selects one of M, N, G, U, H or V. With any other tag, or any branch that
        ' ends without a Return, the function returns Nothing.
        Try

            Dim strNewMode As String
            colparam = New Collection
            Dim Dstbl As New DataTable

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strNewMode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")

            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strDispFields = ds.Tables("CUS_tPrefInvestments").Rows(0).Item("InvDescr")
            '++ Text added for the need of unauth class
            struniqueid = strmnuid + strCrtdBy + strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")

            '++ Set BRANCH CODE from Maker
            ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID
            strScrMnVal = ds.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr")

            '++ Tran Begin
            strconn = objBbkConfig.GetCnStr
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            '++ Tran End
            objuna.FuncInitComp()
            ' M loads a record for modification once the business-layer check on the short
            ' description returns "-1"; a "0" from the check returns its message at once.
            If strNewMode = "M" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnChkModShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return (StrLclRet)
                ElseIf StrLclRet(0) = "-1" Then

                    ' A queue lookup result of "6" appends Prc010 and returns the request, with
                    ' slot 0 still "-1" from the check. Any other value except "0" shows the
                    ' queued copy. "0" reads the stored row from the table.
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)

                    If StrLRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Prc010", "PROCESS", objTDll.FNReadResource("Prc010", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ElseIf Not (StrLRet(0) = "0") Then
                        Dim dsDblTag As DataSet
                        ' The first column of the returned row holds a serialized screen, which is
                        ' parsed a second time into dss1.
                        dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")

                        dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")

                        ' ds.Tables(0) is addressed by position, so the screen table must come
                        ' first in ds.
                        ds.Tables(0).Rows(0).Item("InvShrtDescr") = dss1.Tables(0).Rows(0).Item("InvShrtDescr")
                        ds.Tables(0).Rows(0).Item("InvDescr") = dss1.Tables(0).Rows(0).Item("InvDescr")


                        '++ Return Record Status Begin
                        'set flags
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strNewMode, StrOprBrID, "N", "N")

                        dsDblTag = New DataSet
                        'fetch flag vals from tdb 
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr"))
                        ' StrLclRet now holds the status lookup's result. Only slot 1 is rebuilt
                        ' afterwards, so this lookup's slot 0 is what the caller receives.
                        If StrLclRet(0) = "-1" Then
                            dsDblTag = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDblTag.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDblTag.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDblTag.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        '++ Return Record Status End

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else


                        ' Nothing is queued, so the stored row is selected by short description. A
                        ' result with no tables returns the request with "-1".
                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelPrefInvest(struniqueid, strScrMnVal), "")

                        If DsSel.Tables().Count > 0 Then

                            dss = DsSel.Copy
                            ' The selected table must not already have an InvShrtDescr column,
                            ' because FnAssignToDS adds a new column with that name.
                            FnAssignToDS(dss, "InvShrtDescr", strScrMnVal)

                            ' The table is copied because a DataTable that already belongs to ds
                            ' cannot be added to a second DataSet.
                            Dstbl = ds.Tables("TBLCONTROLDEF").Copy
                            dss.Tables.Add(Dstbl)
                            ' Renaming table 0 lets the status lookup below, and the schema, find
                            ' it by the name CUS_tPrefInvestments.
                            dss.Tables(0).TableName = "CUS_tPrefInvestments"
                            dss.DataSetName = "DETAIL"
                            Dim dsDblTag As DataSet


                            '++ Return Record Status Begin
                            'set flags
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strNewMode, StrOprBrID, "N", "N")
                            dsDblTag = New DataSet
                            'fetch flag vals from tdb 
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr"))
                            If StrLclRet(0) = "-1" Then
                                dsDblTag = objTDll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDblTag.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDblTag.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDblTag.Tables(0).Rows(0).Item("LstModDt"))
                            End If

                            '++ Return Record Status End


                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                            ' Slot 0 is forced to "-1" here, so a failed status lookup does not
                            ' change the result of this branch.
                            StrLclRet(0) = "-1"
                        Else
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    End If
                End If

                Return (StrLclRet)
            ElseIf strNewMode = "N" Then


                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' N only checks the short description for an insert and returns the check's status
                ' and message; it reads no data.
                StrLclRet = objBL.FnChkInsIShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return (StrLclRet)
                ElseIf StrLclRet(0) = "-1" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return (StrLclRet)
                End If


            ElseIf strNewMode = "G" Then

                ' Reads the draft stored under strPKID; the status from FnGetDraft stays in slot 0
                ' of the reply.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")


                ' When no draft row is found, the request comes back with status "0".
                If dsdraft.Tables(0).Rows.Count > 0 Then

                    ' The first column holds the saved screen XML. HDU_PK_ID is then written back
                    ' into it, so a later GF save updates this same draft.
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")

                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)


                    Return (StrLclRet)
                Else
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return (StrLclRet)
                End If
            ElseIf strNewMode = "U" Then


                ' Reads the queued entry by strPKID; any result other than "-1" returns the
                ' request with status "0".
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                If StrLclRet(0) <> "-1" Then
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return (StrLclRet)
                End If
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                ' strScrMnVal is replaced by the queued short description, so the status calls
                ' below look up the queued record and not the one on screen.
                strScrMnVal = dssnew.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr")

                Dim dsDblTag As DataSet
                '++ Return Record Status Begin
                'set flags
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strNewMode, StrOprBrID, "N", "N")

                dsDblTag = New DataSet
                'fetch flag vals from tdb 
                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr"))
                If StrLclRet(0) = "-1" Then
                    dsDblTag = objTDll.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDblTag.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDblTag.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDblTag.Tables(0).Rows(0).Item("LstModDt"))
                End If

                '++ Return Record Status End

                StrLclRet(0) = "-1"

                ' The reply is the queued screen, not the request.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return (StrLclRet)
            ElseIf strNewMode = "H" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                ' History view by strPKID. Unlike M, the result gets no TBLCONTROLDEF table, and
                ' an empty result returns "0" with no message.
                DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelPrefInvest_H(struniqueid, strPKID), "")

                If DsSel.Tables().Count > 0 Then

                    dss = DsSel.Copy

                    FnAssignToDS(dss, "InvShrtDescr", strScrMnVal)
                    dss.Tables(0).TableName = "CUS_tPrefInvestments"


                    dss.DataSetName = "DETAIL"

                    Dim dsDblTag As DataSet


                    '++ Return Record Status Begin
                    'set flags
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strNewMode, StrOprBrID, "N", "N")
                    dsDblTag = New DataSet
                    'fetch flag vals from tdb 
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr"))
                    If StrLclRet(0) = "-1" Then
                        dsDblTag = objTDll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDblTag.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDblTag.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDblTag.Tables(0).Rows(0).Item("LstModDt"))
                    End If

                    '++ Return Record Status End


                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                Else
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                Return (StrLclRet)

            ElseIf strNewMode = "V" Then


                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' V runs the same modify check as M, then reads through the view query; when no
                ' tables come back it returns "0" with message P019 in the user's language.
                StrLclRet = objBL.FnChkModShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return (StrLclRet)
                ElseIf StrLclRet(0) = "-1" Then

                    DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelPrefInvest_vw(struniqueid, strScrMnVal), "")

                    If DsSel.Tables().Count > 0 Then

                        dss = DsSel.Copy
                        FnAssignToDS(dss, "InvShrtDescr", strScrMnVal)
                        dss.Tables(0).TableName = "CUS_tPrefInvestments"


                        dss.DataSetName = "DETAIL"

                        Dim dsDblTag As DataSet


                        '++ Return Record Status Begin
                        'set flags
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strNewMode, StrOprBrID, "N", "N")
                        dsDblTag = New DataSet
                        'fetch flag vals from tdb 
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tPrefInvestments").Rows(0).Item("InvShrtDescr"))
                        If StrLclRet(0) = "-1" Then
                            dsDblTag = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsDblTag.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsDblTag.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsDblTag.Tables(0).Rows(0).Item("LstModDt"))
                        End If

                        '++ Return Record Status End

                        StrLclRet(0) = "-1"

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else

                        StrLclRet(0) = "0"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                        StrLclRet(1) = strerrmsg

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                    Return (StrLclRet)
                End If

            End If
        Catch ex As Exception

            Throw

        Finally
            ' Runs after every Return in the branches above, so each path closes the connection
            ' opened for struniqueid.
            objtxn.FuncCloseConnection(struniqueid)
        End Try

    End Function
    '++ Fetch from DB Ent End

    '++ Delete From DB Ent Start
    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()

    End Function
    '++ Delete From DB Ent End


    Public Function FnRtnListItem(ByVal strPurpose As String) As String

    End Function
    '++ Java script  function start

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)

        ' Parses the UI event XML and reads IsParent from the first row of table 0: True sets
        ' evTASKNAME to "TopLevel D" and anything else sets "TopLevelEn". The reply goes through
        ' the StrRet field with status "-1".
        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

        If ds.Tables(0).Rows(0).Item("IsParent") = True Then

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")

        Else

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")

        End If


        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return (StrRet)
    End Function
    '++ Java script  function end


    '++ Schema Prop Start
    Public Property ScrXmlCaption() As String
        Get
            ' This caption is handed to the business layer before each short-description check.
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed to every XML parse in this class and to the business layer and DAL, so it should be
    ''' set before any public method is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    '++ Schema Prop End

    '++ Child Control Start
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
    ''' Stored as the queue XML of the parent entry; it is used only when ParentMnuId is not empty
    ''' and the parent lookup returns "0".
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get

        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    '++ Child Control End

    '++ Private Process Start
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds a new string column to the first table and sets its value on row 0; for example,
        ' ("X", "5") gives row 0 the value "5" and any other rows DBNull. The table needs a row,
        ' and a column name that already exists makes Columns.Add throw, which is rethrown.
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    '++ Private Process End

End Class
End Namespace
