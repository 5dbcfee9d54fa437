' Turns each screen request's XML into a dataset plus a collection of entity variables, carries
' out the requested identity operation and returns a String array whose element 0 is a status code
' and element 1 is the rebuilt screen XML. FnSetToDB performs the writes: insert, modify, draft
' save, reject and approve. It runs them in one connection and transaction keyed by a string built
' from menu, user and timestamp. An approval check decides whether a change goes straight to the
' identities table or is also recorded in the unauthorized store. FnFetchFrmDB loads records for
' display in several modes over a connection without a transaction, and FnInitPage and
' FnCallFrmUIEvent only reshape the request. In the write paths a step that returns "0" sets
' EFlag, which leads to rollback and a "0" status, while a commit goes with "-1". All request
' state lives in instance fields that every call overwrites, and the schema and caption properties
' are read during the calls, so they are set beforehand.
#Region "Namespace"
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW

#End Region

Namespace CUS.OM
    ''' <summary>
    ''' Each interface function rebuilds its state from strXml into the fields below. Values such as
    ''' StrLclRet, StrRet or dss stay from the previous call until a later step reassigns them, so
    ''' one instance carries one request's state at a time.
    ''' </summary>
    Public Class clsCUSIdentities
#Region "Object Initialisation"

        Dim objBL As New WELNONO.CUS.BL.clsBL_Identities
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Every connection and transaction call goes through objtxn keyed by struniqueid. The key
        ''' must therefore be computed before FuncCreateConnection and must stay unchanged until
        ''' FuncCloseConnection runs in the Finally blocks.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objdal As New WELNONO.CUS.DAL.clsDAL_Identities

        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        ''' <summary>
        ''' In FnSetToDB this holds evOprtnTag and selects the branch. FnFetchFrmDB declares a local
        ''' mode that hides this field.
        ''' </summary>
        Dim mode As String
        Dim Returnval As String
        Dim strFetch As String
        Dim strerrmsg As String
        Private _ScrXmlSchema As String
        Dim strconn As String
        Dim passval As String
        ''' <summary>
        ''' These arrays are declared with upper bound 2, but each assignment from a called function
        ''' replaces the whole array with that function's result. Throughout the class, index 0 is
        ''' read as the status and index 1 as XML or message text.
        ''' </summary>
        Dim StrRet(2) As String
        Dim strScreen As String
        Dim StrLclRet(2) As String
        Dim StrLRet(2) As String
        Dim strCrtdBy As String
        Dim strCrtdDt As String
        Dim struniqueid As String
        ''' <summary>
        ''' Holds the record's ShrtDescr. It is the key passed to the approval, unauthorized-store,
        ''' select and draft calls.
        ''' </summary>
        Dim strScrMnVal As String
        Dim strScrMnVal1 As String
        Dim strmode As String
        Dim strtxnflag As String
        Dim strScrChangXML As String
        Dim strapprove As String
        Dim strPKID As String
        Private _ScrXmlCaption As String
        Dim strscreenxml As String
        Dim SD As String
        ''' <summary>
        ''' D holds Descr from the request. It is the description written with unauthorized entries
        ''' and drafts.
        ''' </summary>
        Dim D As String
        Dim strCrtdDtTm As String
        Dim strlang As String
        Dim StrOprBrID As String
        Dim strMsgID As String
        Dim strmnuid As String
        ''' <summary>
        ''' The failure marker for FnSetToDB. Any step returning "0" sets it, and once it is True
        ''' the transaction is rolled back. It is cleared only near the start of FnSetToDB.
        ''' </summary>
        Dim EFlag As Boolean
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean

        Dim dsby As New DataSet
        Dim ds1 As New DataSet
        Dim dss1 As New DataSet
        Dim dssupd As New DataSet
        Dim dsdraft As New DataSet
        Dim dss As New DataSet
        Dim dssnew As New DataSet
        Dim DsSel As New DataSet
        Dim dshdr As New DataSet
        Dim Dsparam As New DataSet
        Dim ds As DataSet
        Dim dsreturn As DataSet  ''''Used When SesVar Validation is needed for column
        ''' <summary>
        ''' Entity variables read from the request. Values are read with FnRtnEntColValue and
        ''' changed with FnChngEntColValues, and FuncSetXMLString writes them back into the reply,
        ''' so a change made here reaches the screen.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim colparam As Collection


#End Region

#Region "Business Function Varibles"

        ''' <summary>
        ''' When _ParentMnuId is non-empty, the NC, GC and MC paths also look up the parent menu's
        ''' unauthorized entry and may write _ParentXML under the parent menu.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String

#End Region

#Region "Interface Functions"

        ''' <summary>
        ''' Parses the request into ColnEntVar and dstemp and copies the operator branch id into the
        ''' hidden control. It returns "-1" with the rebuilt XML and opens no connection.
        ''' </summary>
        Function FnInitPage(ByVal strXml As String) As String()
            Try
                Dim dstemp As New DataSet
                Dim StrErrRetVal(2) As String
                '-- Get the collection entity variables and their respective
                '-- values from the XML into the dataset
                dstemp.DataSetName = "DETAIL"
                ' This first parse uses the screen schema and fills dstemp with the screen tables,
                ' including TBLCONTROL.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dstemp, strerrmsg, Me._ScrXmlSchema)
                '--initilizing the hiddenOpr Brem ID in Scrn
                objXMLMsg.FuncGetXMLString(strXml, dshdr, dstemp, strerrmsg)
                ' TBLCONTROL needs at least one row and dshdr's first table needs a row with
                ' evBrId. Otherwise the indexing throws and the Catch rethrows it unchanged.
                dstemp.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = dshdr.Tables(0).Rows(0).Item("evBrId")
                StrErrRetVal(0) = "-1"
                StrErrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dstemp, strerrmsg)
                Return StrErrRetVal
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Dispatches on evOprtnTag. allowoverride is passed unchanged to every insert and update
        ''' of the identities table.
        ''' </summary>
        Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Try
                '-- Get the collection entity variables and their respective
                '-- values from the XML into the dataset
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, Me._ScrXmlSchema)

                '-- Get the user and other info related to the Messages to be Posted

                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                ' HDU_PK_ID from TBLCONTROLDEF is the draft key. GC deletes the draft by this key
                ' and GF updates it.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The key joins menu id, user id and evDateTime and strips spaces. For example,
                ' "MN", "USR" and "X Y" give "MNUSRXY".
                struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ' Writes the branch into the hidden control so that every reply built from ds
                ' carries it.
                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID
                strScrMnVal = ds.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr")
                SD = ds.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr")
                D = ds.Tables("CUS_tIdentities").Rows(0).Item("Descr")
                passval = objTDll.FnDSToXML(ds)
                strconn = objBbkConfig.GetCnStr

                ' The connection opens before any branch runs. The Finally block closes it even on
                ' the early returns below.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                EFlag = False

                '-- New Mode Operation
                If mode = "NC" Or mode = "GC" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption


                    ' The short-description check runs before any transaction starts. A "0" result
                    ' returns the check's own message at once, so nothing has to be rolled back.
                    ' Only "-1" goes on to the write.
                    StrLclRet = objBL.FnChkInsShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        strtxnflag = "Y"
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                        ' A "0" from the approval check writes straight to the identities table.
                        ' Any other value inserts the record and also records it in the
                        ' unauthorized store.
                        StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                        If StrLclRet(0) = "0" Then
                            strapprove = "0"
                            dsby = ds.Copy
                            '--passing value to modified by and date and adding in the dataset
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            ' The insert uses the untouched request XML. Its message becomes
                            ' strerrmsg, and that is the message the reply carries at the end.
                            StrLclRet = objdal.FuncCUS_sInsIdentities(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            strerrmsg = StrLclRet(1)
                        Else
                            ' Same insert as the direct path. Afterwards an unauthorized entry is
                            ' written from the serialized ds, under this screen's menu or the
                            ' parent's.
                            StrLclRet = objdal.FuncCUS_sInsIdentities(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            strerrmsg = StrLclRet(1)
                            strscreenxml = objTDll.FnDSToXML(ds)
                            ' Parent routing: if the parent's unauthorized lookup returns "0", an
                            ' entry holding _ParentXML is inserted under the parent menu. If that
                            ' insert returns "-1", a second entry with this screen's XML goes
                            ' under the own menu. Any other lookup result writes only the own-menu
                            ' entry.
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, strscreenxml)
                                        If StrLclRet(0) = "0" Then
                                            EFlag = True
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If

                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                            End If
                        End If
                        ' GC deletes the saved draft inside the same transaction, so a rollback
                        ' leaves the draft in place.
                        If mode = "GC" Then
                            StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                            If StrRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                        ' The returned status follows EFlag: "0" after a rollback and "-1" after a
                        ' commit, whatever the last call returned.
                        If EFlag = True Then
                            objtxn.FuncRollbackTransaction(struniqueid)
                        Else
                            objtxn.FuncCommitTransaction(struniqueid)
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        If EFlag = True Then StrLclRet(0) = "0" Else StrLclRet(0) = "-1"
                        Return StrLclRet
                    End If
                    '-- Modify Mode Operation
                ElseIf mode = "MC" Then
                    ' In MC the approval check runs before the transaction begins, which is the
                    ' reverse of the NC/GC order.
                    objdal.ScrXmlSchema = _ScrXmlSchema

                    strtxnflag = "Y"
                    StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                    ' A "0" from the approval check updates the identities table directly from the
                    ' request XML.
                    If StrLclRet(0) = "0" Then
                        '--passing value to modified by and date and adding in the dataset
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncCUS_sUpdIdentities(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    Else
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' As in FnFetchFrmDB, a "0" here means no pending unauthorized entry for
                        ' this key. The main table is then updated and a new entry is written. Any
                        ' other result updates the existing entry instead.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                        If StrRet(0) = "0" Then

                            '--passing value to modified by and date and adding in the dataset
                            dsby = ds.Copy
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                            StrLclRet = objdal.FuncCUS_sUpdIdentities(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            ' Uses the same parent routing as the insert path: the entry goes
                            ' under the parent menu when the parent lookup returns "0", and also
                            ' under the own menu if that insert returns "-1".
                            If _ParentMnuId <> "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, strscreenxml)
                                        If StrLclRet(0) = "0" Then
                                            EFlag = True
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If

                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, D, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                            End If
                        Else
                            ' Replaces the pending entry's screen XML and description in place and
                            ' leaves the identities table untouched.
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, D, strscreenxml, strCrtdBy, strCrtdDt)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                    End If
                    ' The message is chosen from the status of the last step and from EFlag. These
                    ' messages are always read in en-US, unlike the draft messages, which use the
                    ' user's language.
                    If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    ' Commit or rollback depends only on EFlag, separately from the message and
                    ' status chosen above.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)

                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If

                    Return StrLclRet
                ElseIf mode = "NF" Then
                    ' NF saves the screen as a new draft, keyed by screen id, short description
                    ' and branch, inside its own transaction.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, StrOprBrID, D, strscreenxml, strCrtdBy, strCrtdDt)
                    ' A "-1" from the draft insert returns message P005, in the user's language,
                    ' with status "-1".
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        StrLclRet(0) = "-1"
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    Else
                        ' Any other draft result returns the P026 validation message. A "0" also
                        ' rolls the insert back.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "validation", objTDll.FNReadResource("P026", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                    End If
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "GF" Then
                    ' GF overwrites the draft identified by strPKID with the current screen XML
                    ' and description.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, D, strscreenxml, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' The messages work as in NF: P005 on "-1", otherwise P026. A "0" rolls back.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")

                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "validation", objTDll.FNReadResource("P026", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                    End If
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    Return StrLclRet

                    '-- Reject Mode
                ElseIf mode = "R" Then
                    ' Reject marks the unauthorized entry and then updates the identities table
                    ' from the request, both in one transaction.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                    strtxnflag = "Y"
                    StrLclRet = objuna.FnReject(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' The update's result overwrites the reject's result, but EFlag still records
                    ' a failed reject.
                    StrLclRet = objdal.FuncCUS_sUpdIdentities(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' P004 is shown only when the update returns "-1" and neither step returned
                    ' "0". Every other outcome shows E001.
                    If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    If EFlag = True Then
                        ' On commit, status "-1" is returned. On rollback, "0".
                        objtxn.FuncRollbackTransaction(struniqueid)
                        StrLclRet(0) = "0"
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                        StrLclRet(0) = "-1"
                    End If
                    Return StrLclRet
                    '--Authorise Mode
                ElseIf mode = "A" Then

                    strtxnflag = "Y"
                    ' E001 stays the message whenever FnApprove returns a code not handled below,
                    ' or when applying code "1" fails.
                    strMsgID = "E001"

                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, 4096)
                    ' FnApprove result codes: "1" applies the stored change, "2" gives P014, "3"
                    ' P007, "4" V040 and "5" P008. Any code other than "1" or "2" sets EFlag, so
                    ' that case always rolls back.
                    StrLclRet = objuna.FnApprove(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                        EFlag = True
                    End If
                    If StrLclRet(0) = "1" Then
                        ' The reply's first table holds the stored screen XML in row 0, column 0.
                        ' Each later column is added to ds as a new string column. For example, a
                        ' three-column reply adds two columns to ds.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0))
                        ' ds is replaced by the stored record, so the update and the reply both
                        ' use the approved data rather than the request.
                        ds = ds1.Copy
                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            '--passing value to modified by and date and adding in the dataset
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        ' The update XML is rebuilt from the replaced ds with the schema just
                        ' given to objdal. The result decides EFlag before the unauthorized entry
                        ' is removed.
                        StrLclRet = objdal.FuncCUS_sUpdIdentities(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        ' The unauthorized entry is deleted in the same transaction as the update,
                        ' so both happen or neither does.
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                            ' P003 is set only when the update and the delete return "-1". Else
                            ' the approval fails with E001.
                            strMsgID = "P003"
                        Else
                            StrLclRet(0) = "0"
                        End If

                    ElseIf StrLclRet(0) = "2" Then
                        strMsgID = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If
                    ' The message type is ERROR only for E001 and PROCESS otherwise. The text is
                    ' always read in en-US.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, IIf(strMsgID = "E001", "ERROR", "PROCESS"), objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    ' The reply is built from ds, which for code "1" is the approved record rather
                    ' than the request.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If
            Catch ex As Exception
                ' Any exception rolls the transaction back and is rethrown. The Finally block
                ' still closes the connection.
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally

                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function


        ''' <summary>
        ''' Loads data for display according to evOprtnTag. It opens a connection but no
        ''' transaction.
        ''' </summary>
        Function FnFetchFrmDB(ByVal strXml As String) As String()
            Try
                colparam = New Collection
                Dim dtParam As New DataTable
                Dim mode As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")

                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' Even the G, U and H modes, which look records up by strPKID, need a
                ' CUS_tIdentities row with Descr and ShrtDescr in the request.
                D = ds.Tables("CUS_tIdentities").Rows(0).Item("Descr")
                struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID

                strScrMnVal = ds.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr")

                strconn = objBbkConfig.GetCnStr

                ' The connection is keyed the same way as in FnSetToDB, so the DAL calls below
                ' find it by struniqueid.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                ' objuna is initialized before any unauthorized-store lookup in this method.
                objuna.FuncInitComp()
                '-- Modify mode Operation

                If mode = "M" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' The same short-description check as in modify saves. "0" returns its
                    ' message, and "-1" continues to the lookups.
                    StrLclRet = objBL.FnChkModShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                        '-- First Findout the record in Unauthorised Table
                    ElseIf StrLclRet(0) = "-1" Then
                        ' Status "6" shows P010 and returns the request as sent, with element 0
                        ' still "-1" from the check. Any other non-"0" status means a pending
                        ' entry exists, and that entry is shown.
                        StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)
                        If StrLRet(0) = "6" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        ElseIf StrLRet(0) <> "0" Then
                            ' Row 0, column 0 holds the pending entry's screen XML. Only its
                            ' ShrtDescr and Descr are copied onto the request's first table.
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1))
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0))

                            ds.Tables(0).Rows(0).Item("ShrtDescr") = dss1.Tables(0).Rows(0).Item("ShrtDescr")
                            ds.Tables(0).Rows(0).Item("Descr") = dss1.Tables(0).Rows(0).Item("Descr")

                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")

                            Dim dsst As New DataSet
                            ' When FnFetchRecStatus returns "-1", SendToEdit, LstModBy and
                            ' LstModDt are copied into evRecModifiedStatus, evModifiedBy and
                            ' evModifiedDate. Any other status leaves those variables as they
                            ' were.
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr"))
                            If StrLclRet(0) = "-1" Then
                                dsst = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsst.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsst.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsst.Tables(0).Rows(0).Item("LstModDt"))

                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else

                            '-- If there is no record in the unauthorised table the fetch the record from 
                            '-- authorised table

                            DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelIdentities(struniqueid, strScrMnVal))


                            ' If the select's XML yields no tables, the request is returned
                            ' unchanged with "-1".
                            If DsSel.Tables.Count > 0 Then

                                'assiging Values 
                                dss = DsSel.Copy
                                ' FnAssignToDS adds ShrtDescr as a new column, so the select
                                ' result must not already contain it, or Columns.Add throws.
                                FnAssignToDS(dss, "ShrtDescr", strScrMnVal)

                                ''''Copying the Control Definition Table For Var Substitution
                                ''''This table is required because it is stitched to the screen.
                                dtParam = ds.Tables("TBLCONTROLDEF").Copy
                                ' The control table is copied because a DataTable can belong to
                                ' only one DataSet, and adding ds's own table would throw.
                                dss.Tables.Add(dtParam)
                                dss.DataSetName = "DETAIL"
                                ' Renaming the table and dataset lets the status lookup below and
                                ' the reply find CUS_tIdentities under the name the request uses.
                                dss.Tables(0).TableName = "CUS_tIdentities"
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                                Dim dsst As New DataSet

                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr"))
                                If StrLclRet(0) = "-1" Then
                                    dsst = objTDll.FnXMLToDS(StrLclRet(1))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsst.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsst.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsst.Tables(0).Rows(0).Item("LstModDt"))

                                End If
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                StrLclRet(0) = "-1"

                            Else
                                ''''no records found 
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If


                        End If
                    End If
                    Return StrLclRet
                    '---- New Mode Operation    
                ElseIf mode = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkInsShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Return StrLclRet

                    End If
                    '''If Mode=G
                ElseIf mode = "G" Then
                    ' Reads the draft identified by strPKID. Row 0, column 0 of its first table
                    ' holds the saved screen XML.
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                    ' When the draft store has no row, the request comes back with status "0".
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                        ' Restores HDU_PK_ID so that a later GF or GC call on this screen targets
                        ' the same draft. The status from FnGetDraft is returned unchanged.
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)

                        Return StrLclRet

                    Else
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If

                    '-----if mode =U
                ElseIf mode = "U" Then
                    ' Reads the unauthorized entry identified by strPKID. An empty result makes
                    ' Rows(0) throw, which the Catch rethrows after the connection is closed.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1))
                    dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                    ' The key switches to the stored record's short description, so the status
                    ' lookups use the stored key rather than the request's.
                    strScrMnVal = dssnew.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr")

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")


                    Dim dsrq As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr"))
                    If StrLclRet(0) = "-1" Then
                        dsrq = objTDll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrq.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrq.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrq.Tables(0).Rows(0).Item("LstModDt"))

                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)

                    Return StrLclRet
                    '------if mode =H
                ElseIf mode = "H" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema

                    ' Selects by strPKID. When no tables come back, the block is skipped and
                    ' StrLclRet keeps whatever it last held.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelIdentities_H(struniqueid, strPKID))

                    If DsSel.Tables.Count > 0 Then

                        dss = DsSel.Copy
                        ' ShrtDescr comes from the request's strScrMnVal, not from the selected
                        ' row.
                        FnAssignToDS(dss, "ShrtDescr", strScrMnVal)
                        dss.Tables(0).TableName = "CUS_tIdentities"
                        dss.DataSetName = "DETAIL"

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")

                        Dim dsrh As New DataSet
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr"))
                        If StrLclRet(0) = "-1" Then
                            dsrh = objTDll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsrh.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsrh.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsrh.Tables(0).Rows(0).Item("LstModDt"))

                        End If
                        StrLclRet(0) = "-1"


                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)

                    End If
                    Return StrLclRet
                    '------if mode =V
                ElseIf mode = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    StrLclRet = objBL.FnChkModShrtDescr(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                        '-- First Findout the record in Unauthorised Table
                    ElseIf StrLclRet(0) = "-1" Then
                        ' Selects the record by short description once the modify check passes.
                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelIdentities_VW(struniqueid, strScrMnVal))
                        If DsSel.Tables.Count > 0 Then

                            dss = DsSel.Copy
                            FnAssignToDS(dss, "ShrtDescr", strScrMnVal)
                            dss.Tables(0).TableName = "CUS_tIdentities"
                            dss.DataSetName = "DETAIL"
                            ' On a hit, P001 is appended in en-US. On a miss, P019 is read in the
                            ' user's language and the status is "0".
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")

                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")

                            Dim dsfv As New DataSet
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tIdentities").Rows(0).Item("ShrtDescr"))
                            If StrLclRet(0) = "-1" Then
                                dsfv = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsfv.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsfv.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsfv.Tables(0).Rows(0).Item("LstModDt"))

                            End If
                            StrLclRet(0) = "-1"

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        Else
                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                        Return StrLclRet
                    End If
                End If
            Catch ex As Exception
                Throw
            Finally

                objtxn.FuncCloseConnection(struniqueid)
            End Try

        End Function


        Function FnDeleteFrmDB(ByVal strXml As String) As String()

        End Function

        Function FnRtnListItem(ByVal strPurpose As String) As String

        End Function

        ''' <summary>
        ''' Sets evTASKNAME from the IsParent value in row 0 of the first table and always answers
        ''' "-1". No connection is opened.
        ''' </summary>
        Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

            If ds.Tables(0).Rows(0).Item("IsParent") = True Then

                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            ' Returns the instance's StrRet array, the same field the GC draft deletion also
            ' assigns.
            Return StrRet
        End Function

#End Region

#Region "Page Properties"

        ''' <summary>
        ''' Passed to objBL before each short-description check.
        ''' </summary>
        Public Property ScrXmlCaption As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property

        ''' <summary>
        ''' Used for every request parse and handed to objBL and objdal before their checks and
        ''' updates.
        ''' </summary>
        Public Property ScrXmlSchema As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        Public Property ParentScrId() As String
            Get
                ParentScrId = _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property

        ''' <summary>
        ''' A non-empty value switches on the parent-menu routing of unauthorized entries in
        ''' FnSetToDB.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                ParentMnuId = _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property

        ''' <summary>
        ''' The screen XML stored as the parent menu's unauthorized entry when that routing applies.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                ParentXML = _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property

#End Region

#Region "Functions"

        ''' <summary>
        ''' Adds ItmName as a new string column to the first table and sets it in row 0. Approve
        ''' mode relies on this to append the extra values from the approval reply.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                ' Columns.Add throws DuplicateNameException if the column already exists, so each
                ' name can be added only once to a given dataset.
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                ' The table needs a row 0, and ItmVal must not be Nothing, because ToString on
                ' Nothing throws.
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

    End Class
End Namespace
