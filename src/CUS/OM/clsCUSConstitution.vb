Imports System.Xml
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDataTypes
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONO.CUS.BL
Imports WELNONO.CUS.DAL
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.DAL_WELNONO
Namespace CUS.OM
    ''' <summary>
    ''' TASK
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clsCUSConstitution
#Region "Constant Strings"

        ''' <summary>
        ''' Handles constitution-code requests: each public call parses request XML into the shared
        ''' entity collection ColnEntVar and dataset ds, reads user, menu, branch, date-time and
        ''' operation tag, and joins menu id, user id and date-time into struniqueid, the key for
        ''' the DAComCon connection and transaction. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB
        ''' branch on the tag and chain checks in objBL, table calls in objdal, the unauthorised
        ''' queue in objuna and drafts in objdraft. Each returns a status array: slot 0 a code ("-1"
        ''' treated as success, "0" as failure), slot 1 the rebuilt response XML. State lives in
        ''' class fields, so each call overwrites the last.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config
        ''' <summary>
        ''' Business-rule checks on the constitution code (insert, modify, delete); they receive the
        ''' screen schema and caption just before each check.
        ''' </summary>
        Dim objBL As New clsBL_Constitution
        ''' <summary>
        ''' Table access for constitution rows: insert, update, select (current, view, history),
        ''' delete, description lookup and record-status fetch, all keyed by struniqueid.
        ''' </summary>
        Dim objdal As New clsDAL_Constitution
        ''' <summary>
        ''' Supplies the record-status entity variables and the list-of-values data used by
        ''' FnRtnListItem.
        ''' </summary>
        Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Converts between DataSet and XML and reads message text from resources by code and
        ''' language; objthedll below is a second instance used the same way.
        ''' </summary>
        Dim objTDll As New StrManip
        Private objthedll As New StrManip
        Private objdraft As New DAL_Draft
        ''' <summary>
        ''' Unauthorised-queue service: approval check, fetch, insert, update, approve, reject and
        ''' delete of queued entries, keyed by menu id, code and branch.
        ''' </summary>
        Dim objuna As New TTUnAuthorized
        Dim objWELNONOGEN As New clsWELNONOGEN
        ''' <summary>
        ''' Parses request XML into ColnEntVar plus a dataset, serialises them back into response
        ''' XML, and appends coded messages to strerrmsg.
        ''' </summary>
        Dim objXMLMsg As New clsXMLMessage


        ''' <summary>
        ''' Connection and transaction object for FnSetToDB and FnFetchFrmDB; every call on it
        ''' passes struniqueid, so the id must be built before the connection is created.
        ''' </summary>
        Dim objtxn As New DAComCon
        ''' <summary>
        ''' FnDeleteFrmDB commits, rolls back and closes through this instance, passing the same
        ''' struniqueid that objtxn used when opening.
        ''' </summary>
        Dim objDATxn As New DAComCon

#End Region

#Region "Global Private Variables"

        ''' <summary>
        ''' mode holds the evOprtnTag value that selects the branch; strerrmsg accumulates the coded
        ''' messages sent back with the response; _ScrXmlSchema is handed to every parse call.
        ''' </summary>
        Private mode As String, strerrmsg As String, _ScrXmlSchema As String, _ScrXmlCaption As String, strconn As String, passval As String

        ''' <summary>
        ''' Status arrays declared with upper bound 2; only index 0 (status code) and index 1
        ''' (message or XML) are read or written.
        ''' </summary>
        Private StrRet(2) As String, StrLRet(2) As String, StrLclRet(2) As String, strScreen As String, strCrtdBy As String
        ''' <summary>
        ''' strScrMnVal holds the CONSTCODE of the request row and is the record key passed to the
        ''' queue, draft and table calls; struniqueid is the connection key.
        ''' </summary>
        Private strCrtdDt As String, struniqueid As String, strMnuid As String, strScrMnVal As String
        ''' <summary>
        ''' strPKID comes from TBLCONTROLDEF.HDU_PK_ID and keys draft, queued-entry and history
        ''' lookups.
        ''' </summary>
        Private strlang As String, strtxnflag As String, strCrtdDtTm As String, strapprove As String, strPKID As String
        ''' <summary>
        ''' strDispFields carries CONSTNAME as the display text stored with queue and draft entries;
        ''' strscreenxml is the serialised screen stored as their payload.
        ''' </summary>
        Private strDispFields As String, strscreenxml As String, StrOprBrID As String, strMsgID As String, StringXml As String
        Private Ret(2) As String
        ''' <summary>
        ''' Set through the Parent properties; a non-empty _ParentMnuId makes FnSetToDB also queue a
        ''' parent entry carrying _ParentXML.
        ''' </summary>
        Private _ParentMnuId As String, _ParentScrId As String, _ParentXML As String
        ''' <summary>
        ''' All four are Boolean. EFlag turns True when any step returns "0" and then forces a
        ''' rollback; TxnFlag marks an open transaction in FnDeleteFrmDB so its Finally block rolls
        ''' it back.
        ''' </summary>
        Private tranmode1, tranmode2, TxnFlag, EFlag As Boolean
        Private strXML As String, strretval As String
        ''' <summary>
        ''' Shared datasets; ds is replaced by each parse call and, in approval, by the stored
        ''' queued copy, so its content depends on the last method run.
        ''' </summary>
        Private dsby As New DataSet, ds1 As New DataSet, dss1 As New DataSet, dssupd As New DataSet, Dsparam As New DataSet
        Private dsdraft As New DataSet
        Private dss As New DataSet, dshdr As New DataSet, dssnew As New DataSet, ds As New DataSet, dsreturn As New DataSet, DsSel As New DataSet, dsDesc As New DataSet
        Private colparam As Collection
        ''' <summary>
        ''' Entity variables (ev* names) read with FnRtnEntColValue and rewritten with
        ''' FnChngEntColValues; it is filled by the parse call and serialised into every response.
        ''' </summary>
        Private ColnEntVar() As Collection
#End Region

#Region "FnAddDetail"

        ''' <summary>
        ''' Prepares the initial page: parses the request once into ColnEntVar and a local ds, once
        ''' more into the header set dshdr, copies the header's evBrId into the hidden branch field,
        ''' and returns "-1" with the rebuilt XML. No connection is opened; exceptions pass straight
        ''' to the caller.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim ds As New DataSet
                Dim strErr(2) As String
                ds.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strXml, dshdr, ds, strerrmsg)
                ' Needs at least one row in TBLCONTROL and in the first header table; an empty
                ' table raises an index exception that the Catch rethrows.
                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = dshdr.Tables(0).Rows(0).Item("evBrId")
                strErr(0) = "-1"
                strErr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return strErr
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Saves changes according to evOprtnTag: NC/GC insert, MC modify, NF/GF save a draft, R
        ''' reject, A approve. It opens a connection under struniqueid, runs the steps inside one
        ''' ReadCommitted transaction, rolls back when EFlag is set and commits otherwise. An
        ''' unmatched tag, or a code check that returns neither "0" nor "-1", reaches the end of the
        ''' function, which then returns Nothing; the connection is closed in Finally on every path.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Try
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                ' CStr on a DBNull key throws, so the first TBLCONTROLDEF row must carry HDU_PK_ID
                ' even for tags that do not use it.
                strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strDispFields = CStr(ds.Tables("CUS_tConstitution").Rows(0).Item("CONSTNAME"))
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")                                        '16 July 2010
                ' Example: menu "MN01", user "U 7", date-time "D 1" give "MN01U 7D 1", and the
                ' Replace below turns it into "MN01U7D1", the key for every connection,
                ' transaction and service call in this request.
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ' The branch from the entity variables overwrites the hidden branch field so the
                ' response echoes the operating branch.
                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID
                strScrMnVal = CStr(ds.Tables("CUS_tConstitution").Rows(0).Item("CONSTCODE"))
                passval = objTDll.FnDSToXML(ds)
                strconn = objBbkConfig.GetCnStr()
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                ' Reset because EFlag is a field and would otherwise keep the outcome of an
                ' earlier call.
                EFlag = False

                ' NC and GC share the insert path; GC additionally deletes the draft that the
                ' record came from once the insert steps are done.
                If mode = "NC" Or mode = "GC" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A "0" from the code check returns at once with the check's message; no
                    ' transaction has been started yet, and Finally still closes the connection.
                    StrLclRet = objBL.FnChkInsConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        strtxnflag = "Y" 'Changed on 31Aug2010 For Concurrency Control
                        ' FnChkApprv runs before the transaction begins; a "0" means the insert
                        ' goes straight to the table, anything else means the insert is also
                        ' queued for authorisation.
                        StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        If StrLclRet(0) = "0" Then
                            strapprove = "0"
                            dsby = ds.Copy()
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            ' The insert is fed the caller's original XML, not ds, so any changes
                            ' made to ds above do not reach the table.
                            StrLclRet = objdal.FuncCUS_sInsConstitution(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True

                            End If
                            strerrmsg = StrLclRet(1)
                        Else
                            ' Queued path: the row is inserted first, then a queue entry holding
                            ' the serialised screen is added under the same transaction.
                            StrLclRet = objdal.FuncCUS_sInsConstitution(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True

                            End If
                            strerrmsg = StrLclRet(1)
                            strscreenxml = objTDll.FnDSToXML(ds)
                            ' With a parent menu set, the parent entry is checked first: on "0"
                            ' the parent entry is inserted with _ParentXML, and only if that
                            ' insert returns "-1" is the child entry queued; otherwise only the
                            ' child entry is queued.
                            If Not _ParentMnuId = "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True

                                    End If
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                        If StrLclRet(0) = "0" Then
                                            EFlag = True

                                        End If
                                        If Not StrLclRet(0) = "-1" Then
                                            strretval = "0"
                                        End If
                                    Else
                                        strretval = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True

                                    End If
                                    If Not StrLclRet(0) = "-1" Then
                                        strretval = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True

                                End If
                                If Not StrLclRet(0) = "-1" Then
                                    strretval = "0"
                                End If
                            End If
                        End If
                        ' Deletes the draft keyed by strPKID; a "0" result marks failure and rolls
                        ' back the whole insert.
                        If mode = "GC" Then
                            StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                            If StrRet(0) = "0" Then
                                EFlag = True

                            End If
                        End If
                        ' Example: insert "-1" and queue insert "-1" leave EFlag False, so the
                        ' work commits and status "-1" is returned; a single "0" anywhere rolls
                        ' back and returns "0".
                        If EFlag = True Then
                            objtxn.FuncRollbackTransaction(struniqueid)
                            StrLclRet(0) = "0"
                        Else
                            objtxn.FuncCommitTransaction(struniqueid)
                            StrLclRet(0) = "-1"
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Return StrLclRet
                    End If
                ElseIf mode = "MC" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Modify path: a "0" from FnChkApprv updates the table directly; otherwise the
                    ' queue is consulted before anything is written.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    If StrLclRet(0) = "0" Then
                        dsby = ds.Copy()
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncCUS_sUpdConstitution(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True

                        End If
                    Else
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' On "0" the table is updated and new queue entries are inserted (with the
                        ' same parent handling as insert); any other result rewrites the existing
                        ' queue entry with FnUpdateUnAuth instead of inserting a new one.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                        If StrRet(0) = "0" Then
                            dsby = ds.Copy()
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            StrLclRet = objdal.FuncCUS_sUpdConstitution(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True

                            End If
                            If Not _ParentMnuId = "" Then
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True

                                    ElseIf StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                        If StrLclRet(0) = "0" Then
                                            EFlag = True

                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True

                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True

                                End If
                            End If
                        Else
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                            If StrLclRet(0) = "0" Then
                                EFlag = True

                            End If
                        End If
                    End If
                    ' Message choice: a last result of "-1" with no earlier failure gives P001 and
                    ' status "-1"; every other outcome gives E001 and status "0".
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
                    ' Commit or rollback here follows EFlag alone.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "NF" Then

                    ' New draft: the whole screen is serialised and stored as a draft row with
                    ' code, display name, user and date.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                    ' A draft insert returning "-1" yields P005 and status "-1"; any other result
                    ' yields E001 while the returned code stays as the draft service gave it.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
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

                    strscreenxml = objTDll.FnDSToXML(ds)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    ' Rewrites the draft keyed by strPKID with the current screen; a "0" result
                    ' sets EFlag and rolls back.
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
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
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "R" Then
                    ' Reject: the queued entry is removed, then the table row is updated from the
                    ' caller's XML, both in one transaction, so a "0" from either step undoes
                    ' both.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y" 'Changed on 31Aug2010 For Concurrency Control
                    ''oVERVIEW-dELETE UNAUTH ENTRY CALL DAL SERVICE TO UPDATE
                    StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If

                    StrLclRet = objdal.FuncCUS_sUpdConstitution(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' P004 only when the update returned "-1" and the reject had not failed;
                    ' otherwise E001.
                    If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                    ' The returned status is reset from EFlag: "0" after rollback, "-1" after
                    ' commit.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                        StrLclRet(0) = "0"
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                        StrLclRet(0) = "-1"
                    End If
                    Return StrLclRet
                ElseIf mode = "A" Then
                    strtxnflag = "Y" 'Changed on 31Aug2010 For Concurrency Control
                    ' E001 stays the message unless one of the approval result codes below
                    ' replaces it.
                    strMsgID = "E001"
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                    ' Codes "1" and "2" are the only approval results that do not set EFlag; "3",
                    ' "4", "5" and any other code roll back.
                    If Not StrLclRet(0) = "1" And Not StrLclRet(0) = "2" Then
                        EFlag = True
                    End If
                    If StrLclRet(0) = "1" Then
                        ' The approval result nests XML: row 0, column 0 holds the queued screen
                        ' XML, and each further column is appended to ds as a string column.
                        ' Example: a row with three columns adds columns 1 and 2 to ds with their
                        ' values.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                        ds1 = objTDll.FnXMLToDS(CStr(dssupd.Tables(0).Rows(0).Item(0)), "")
                        ' ds is replaced by the queued copy, so the table update and the response
                        ' reflect the queued data rather than the approver's request.
                        ds = ds1.Copy
                        For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            ' FnAssignToDS adds a new column each time; a name already present in
                            ' ds raises an exception, which the Catch turns into a rollback.
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, CStr(dssupd.Tables(0).Rows(0).Item(i)))
                        Next
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        ' The update XML is rebuilt from ColnEntVar and the queued ds.
                        StrLclRet = objdal.FuncCUS_sUpdConstitution(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If

                        'On 25Sep2010
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)

                        ' The queued entry is deleted after the update; a "0" here rolls back the
                        ' update as well.
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        ' P003 with status "-1" only when the queue delete returned "-1" and no
                        ' earlier step failed; otherwise status is forced to "0" and the message
                        ' stays E001.
                        If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                            strMsgID = "P003"
                        Else
                            StrLclRet(0) = "0"
                        End If


                    ElseIf StrLclRet(0) = "2" Then
                        ' Code "2" commits, since EFlag is untouched, and reports P014 with status
                        ' "-1".
                        strMsgID = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "V040"

                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"

                    End If
                    ' Only E001 is tagged ERROR; every other code is tagged PROCESS. The text is
                    ' always read in en-US.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, IIf(strMsgID = "E001", "ERROR", "PROCESS"), objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    ' The response is built from ds, which after a successful code "1" is the
                    ' queued data.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet

                End If
            Catch
                ' Any exception rolls back the objtxn transaction before rethrowing; Finally then
                ' closes the connection.
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid) ' 1 Sep 2010

            End Try

        End Function

        ''' <summary>
        ''' Loads data for the screen by evOprtnTag: M for modify, N for a new-code check, G a
        ''' draft, U a queued entry, H a history row, V a view. It opens a connection but never a
        ''' transaction, so nothing here commits or rolls back. The local mode shadows the field of
        ''' the same name.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Dim mode As String
            Dim dtDeref As DataTable '05 July 2010

            Try
                colparam = New Collection
                dtDeref = New DataTable
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")                                                '16 July 2010

                strDispFields = CStr(ds.Tables("CUS_tConstitution").Rows(0).Item("CONSTNAME"))
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ' As in FnSetToDB, the operating branch is written into the hidden branch field
                ' before any response is built.
                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID
                strScrMnVal = CStr(ds.Tables("CUS_tConstitution").Rows(0).Item("CONSTCODE"))

                strconn = objBbkConfig.GetCnStr()
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)

                objuna.FuncInitComp()


                If mode = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Modify load: a "0" from the modify check returns its message; on "-1" the
                    ' queue is consulted for a pending change.
                    StrLclRet = objBL.FnChkModConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                        ' Queue code "6" leads to a description lookup; on "-1" the description is
                        ' copied into a DCONSTCODE column, and the response carries P010.
                        If StrLRet(0) = "6" Then 'added on 1 oct 2010
                            Ret = objdal.FnGetDescFld(struniqueid, strScrMnVal)
                            If Ret(0) = "-1" Then
                                dsDesc = objthedll.FnXMLToDS(Ret(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tConstitution"
                                dsDesc.Tables("CUS_tConstitution").Columns.Item("DCONSTCODE").ColumnName = "DCONSTCODE"
                                ' The column is added only when missing so the assignment below
                                ' has a target.
                                If Not ds.Tables("CUS_tConstitution").Columns.Contains("DCONSTCODE") Then
                                    ds.Tables("CUS_tConstitution").Columns.Add("DCONSTCODE")
                                End If
                                ds.Tables("CUS_tConstitution").Rows(0).Item("DCONSTCODE") = dsDesc.Tables("CUS_tConstitution").Rows(0).Item("DCONSTCODE")


                            End If
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", "en-US", "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        ElseIf Not StrLRet(0) = "0" Then

                            ' A pending change exists: the queued screen XML, nested in row 0
                            ' column 0, supplies code, name, order and type, which overwrite the
                            ' request values in ds.
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                            dss1 = objTDll.FnXMLToDS(CStr(dsreturn.Tables(0).Rows(0).Item(0)), "")
                            ds.Tables(0).Rows(0).Item("CONSTCODE") = dss1.Tables(0).Rows(0).Item("CONSTCODE")
                            ds.Tables(0).Rows(0).Item("CONSTNAME") = dss1.Tables(0).Rows(0).Item("CONSTNAME")
                            ds.Tables(0).Rows(0).Item("SeqOrder") = dss1.Tables(0).Rows(0).Item("SeqOrder")
                            ds.Tables(0).Rows(0).Item("ConstType") = dss1.Tables(0).Rows(0).Item("ConstType")


                            ''CODE ADDED FOR RECSTATUS ENTS 14Jan2010
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                            Dim Dsrecstat As New DataSet
                            ' Record status: when the fetch returns "-1", SendToEdit, LstModBy and
                            ' LstModDt become evRecModifiedStatus, evModifiedBy and evModifiedDate
                            ' in ColnEntVar and thus reach the response.
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables(0).Rows(0).Item("CONSTCODE"))
                            If StrLclRet(0) = "-1" Then
                                Dsrecstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", Dsrecstat.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                            End If

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' No pending change: the live row is selected and returned instead of
                            ' the request data.
                            DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(struniqueid, strScrMnVal), "")
                            If DsSel.Tables.Count > 0 Then
                                dss = DsSel.Copy

                                FnAssignToDS(dss, "ConstCode", strScrMnVal)

                                ' The control table is copied because a DataTable can belong to
                                ' only one DataSet; adding the table itself to dss would throw.
                                dtDeref = ds.Tables("TBLCONTROLDEF").Copy
                                dss.Tables.Add(dtDeref)

                                ' Renaming the table and the dataset lets the serialised response
                                ' match the names the screen expects.
                                dss.Tables(0).TableName = "CUS_tConstitution"
                                dss.DataSetName = "DETAIL"
                                ''CODE ADDED FOR RECSTATUS ENTS 14Jan2010
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                                Dim Dsrecstat As New DataSet
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("CONSTCODE"))
                                If StrLclRet(0) = "-1" Then
                                    Dsrecstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", Dsrecstat.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                                End If
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                ' An empty select still returns "-1", echoing the request dataset
                                ' unchanged.
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If

                        End If
                    End If
                    Return StrLclRet
                ElseIf mode = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' New-code load only runs the insert check and returns its message; status "0"
                    ' or "-1" is passed back, and any other code is returned as the check gave it.
                    StrLclRet = objBL.FnChkInsConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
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
                    Return StrLclRet

                ElseIf mode = "G" Then
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    ' The draft result nests XML: when its first table has rows, row 0 column 0
                    ' holds the stored screen, otherwise status "0" is returned with the request
                    ' data.
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ''On 18 Aug 2010
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(CStr(dsdraft.Tables(0).Rows(0).Item(0)), "")
                        ' The stored draft's key is overwritten with the requested strPKID so a
                        ' later GF save updates the same draft.
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)


                        Return StrLclRet
                    Else
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                ElseIf mode = "U" Then
                    ' Queued-entry load keyed by strPKID: the stored screen, nested in row 0
                    ' column 0, becomes the response and its CONSTCODE replaces strScrMnVal for
                    ' the record-status lookup.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                    dssnew = objTDll.FnXMLToDS(CStr(dss.Tables(0).Rows(0).Item(0)), "")
                    strScrMnVal = CStr(dssnew.Tables("CUS_tConstitution").Rows(0).Item("CONSTCODE"))
                    ''CODE ADDED FOR RECSTATUS ENTS 14Jan2010
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                    Dim Dsrecstat As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables(0).Rows(0).Item("CONSTCODE"))
                    If StrLclRet(0) = "-1" Then
                        Dsrecstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", Dsrecstat.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                    Return StrLclRet
                    ''''''VIEW OF HISTORY RECORDS
                ElseIf mode = "H" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' History select keyed by strPKID; the request's code is appended as a
                    ' CONSTCODE column before the record-status lookup reads it back.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution_H(struniqueid, strPKID), "")
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        FnAssignToDS(dss, "CONSTCODE", strScrMnVal)

                        dss.Tables(0).TableName = "CUS_tConstitution"
                        dss.DataSetName = "DETAIL"
                        ''CODE ADDED FOR RECSTATUS ENTS 14Jan2010
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                        Dim Dsrecstat As New DataSet
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("CONSTCODE"))
                        If StrLclRet(0) = "-1" Then
                            Dsrecstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", Dsrecstat.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf mode = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' View load runs the same modify check as M; on "-1" the view select supplies
                    ' the row and the message P001.
                    StrLclRet = objBL.FnChkModConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitutionVW(struniqueid, strScrMnVal), "")
                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy

                            dss.Tables(0).TableName = "CUS_tConstitution"
                            dss.DataSetName = "DETAIL"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                            ''CODE ADDED FOR RECSTATUS ENTS 14Jan2010
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                            Dim Dsrecstat As New DataSet
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("CONSTCODE"))
                            If StrLclRet(0) = "-1" Then
                                Dsrecstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", Dsrecstat.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModBy")))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(Dsrecstat.Tables(0).Rows(0).Item("LstModDt")))
                            End If
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        Else
                            ' No tables from the view select gives status "0" with P019 and the
                            ' request data.
                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                        Return StrLclRet
                    End If
                End If

            Catch
                Throw
            Finally
                ' Closes the connection on every path, including the early returns and rethrown
                ' exceptions.
                objtxn.FuncCloseConnection(struniqueid)


            End Try

        End Function

#End Region

#Region "FnDeleteFrmDB"

        ''' <summary>
        ''' Deletes a constitution code when evOprtnTag is "D": checks the code, removes its queued
        ''' entries, deletes the row, commits on "-1" and rolls back otherwise. Any other tag skips
        ''' the Select Case, returns "-1" with the rebuilt XML, and the Finally block rolls back the
        ''' still-open transaction.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Try
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strPKID = CStr(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StringXml = objthedll.FnDSToXML(ds)
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")                                               '16 July 2010
                strDispFields = CStr(ds.Tables("CUS_tConstitution").Rows(0).Item("CONSTNAME"))
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                strScrMnVal = CStr(ds.Tables("CUS_tConstitution").Rows(0).Item("CONSTCODE"))
                passval = objTDll.FnDSToXML(ds)
                strconn = objBbkConfig.GetCnStr()
                ' Default status for tags that match no case.
                StrRet(0) = "-1"
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' Set right after the transaction begins and cleared once it is committed or
                ' rolled back, so Finally rolls back only when neither happened, such as after an
                ' exception.
                TxnFlag = True
                Dim dssrch As New DataSet
                ' Round trip: ds, serialised into passval, is parsed and serialised again to
                ' produce strXML for the delete call.
                dssrch = objthedll.FnXMLToDS(passval, "")
                strXML = objthedll.FnDSToXML(dssrch)

                Select Case mode ' Process according to the operation
                    Case "D"
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        ' A "-1" from the delete check removes queued entries first and then the
                        ' row; a failing row delete sets status "0" and takes the service's
                        ' message.
                        StrLclRet = objBL.FnChkDelConsCode(struniqueid, XMLStr)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelunauthrecs(struniqueid, strMnuid, strScrMnVal, strlang) 'added on 1 oct 2010 for concurency control
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FuncCUS_sDelConstitution(struniqueid, strXML, strScrMnVal)
                                If StrLclRet(0) = "-1" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                    StrLclRet(1) = strerrmsg
                                Else
                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If

                            End If
                        Else
                            'Else added on 1 oct 2010 for concurrent entry check
                            StrLclRet(0) = objdal.FnConstitutionChk(struniqueid, strScrMnVal)
                            ' When the delete check fails, FnConstitutionChk decides whether the
                            ' same queue-then-row deletion still runs; any result other than "-1"
                            ' leaves the status from that check in place.
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelunauthrecs(struniqueid, strMnuid, strScrMnVal, strlang)
                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objdal.FuncCUS_sDelConstitution(struniqueid, strXML, strlang)
                                    If StrLclRet(0) = "-1" Then
                                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                                        StrLclRet(1) = strerrmsg
                                    Else
                                        strerrmsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If
                                End If
                            End If
                        End If
                        ' Only a final "-1" commits; every other code rolls back.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(struniqueid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(struniqueid)
                            TxnFlag = False
                        End If
                        StrRet(0) = StrLclRet(0)
                End Select
                ' The response always uses the request ds together with the accumulated messages.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                StrRet(1) = StrLclRet(1)
                Return StrRet
            Catch
                Throw

            Finally
                If (TxnFlag) Then
                    objDATxn.FuncRollbackTransaction(struniqueid)
                End If
                objDATxn.FuncCloseConnection(struniqueid)
            End Try
        End Function


#End Region


#Region "FnRtnListItem"

        ''' <summary>
        ''' Returns list-of-values data as XML for strPurpose: after parsing the request and
        ''' building struniqueid, it asks ObjWELNONO for the list using empty parent and parameter
        ''' collections and serialises the result.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim colParam As New Collection, ReturnTable As String, Dsprodet As New DataSet
            Dim colparent As New Collection
            Try
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                struniqueid = strMnuid + strCrtdBy + strCrtdDtTm
                struniqueid = Replace(struniqueid, " ", "")
                ' Every purpose takes the same path: the "BSOPR" and "CY" cases contain no
                ' statements.
                Select Case strPurpose
                    Case "BSOPR"


                    Case "CY"

                        'For Other LOVs
                End Select
                'code addition on 13Sep2010--Unique idedntifier
                ObjWELNONO.FuncInitComp()
                ' colParam here is the local, empty collection, not the class field colparam.
                Dsprodet = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, colparent, colParam)
                ReturnTable = objTDll.FnDSToXML(Dsprodet)
                Return ReturnTable
            Catch
                Throw
            Finally
                ' Runs after the return value has been computed, so clearing the reference does
                ' not affect the returned XML.
                Dsprodet = Nothing
            End Try
        End Function

#End Region

#Region "FnCallFrmUIEvent"

        ''' <summary>
        ''' This function will call from UI Event Handler to set entire detail according to master value
        ''' </summary>
        ''' <param name="xmlstr">Form XMl</param>
        ''' <param name="ctrlname">Control variable which is raising event</param>
        ''' <param name="Eventname">Event name changedate/click etc</param>
        ''' <returns>XMl having details fields</returns>
        ''' <remarks></remarks>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            ' Parses the request, then sets evTASKNAME from the IsParent flag in row 0 of the
            ' first table; no connection is opened and exceptions are not caught here.
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("IsParent") = True Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            ' Always "-1"; the return value is the StrRet array, typed Object because the function
            ' has no As clause.
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet
        End Function

#End Region

#Region "Property Definitions Setting and Getting Data"

        ''' <summary>
        ''' Sets and gets Screen Xml caption From XML
        ''' </summary>
        ''' <value>Screen Caption</value>
        ''' <returns>String</returns>
        ''' <remarks></remarks>

        Public Property ScrXmlCaption() As String
            Set(ByVal Val As String)
                ' Handed to objBL before each code check.
                _ScrXmlCaption = Val
            End Set
            Get
                Return _ScrXmlCaption
            End Get
        End Property

        ''' <summary>
        ''' Sets and gets Screen Xml Schema From XML
        ''' </summary>
        ''' <value>Screen XML Schema</value>
        ''' <returns>String</returns>
        ''' <remarks></remarks>

        Public Property ScrXmlSchema() As String
            Set(ByVal Val As String)
                ' Passed to every parse call and to objBL and objdal before their checks and
                ' updates.
                _ScrXmlSchema = Val
            End Set
            Get
                Return _ScrXmlSchema
            End Get
        End Property
        Public Property ParentScrId() As String
            Set(ByVal Val As String)
                _ParentScrId = Val
            End Set
            Get
                Return _ParentScrId
            End Get
        End Property
        Public Property ParentMnuId() As String
            Set(ByVal Val As String)
                ' A non-empty value makes FnSetToDB look up and queue a parent entry alongside the
                ' record's own.
                _ParentMnuId = Val
            End Set
            Get
                Return _ParentMnuId
            End Get
        End Property
        Public Property ParentXML() As String
            Set(ByVal Val As String)
                ' Stored verbatim as the payload of the parent queue entry.
                _ParentXML = Val
            End Set
            Get
                Return _ParentXML
            End Get
        End Property

#End Region

#Region "Optional Codes"
        ''' <summary>
        ''' To add New Column in the Dataset
        ''' </summary>
        ''' <param name="DSet">Dataset Variable</param>
        ''' <param name="ItmName">Column Name</param>
        ''' <param name="ItmVal">Column Value</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                ' Works on the first table and its first row only: an existing column of the same
                ' name makes Add throw, and a table with no rows makes the assignment throw. The
                ' function has no return statement, so callers get Nothing.
                DSet.Tables(0).Columns.Add(ItmName, CType(System.Type.GetType("System.String"), System.Type))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch
                Throw
            End Try
        End Function
#End Region

    End Class
End Namespace
