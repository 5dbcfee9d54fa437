' Serves a constituent maintenance screen: each public call takes the screen's XML, unpacks it
' into entity variables (ColnEntVar) and a DataSet, and reads the user, menu, branch and operation
' tag from them. FnSetToDB and FnFetchFrmDB join menu id, user id and request time into one key
' that names a connection and transaction on objtxn. Every business-rule (objBL), table (objdal),
' pending-approval (objuna) and draft (objdraft) call gets that key, so they all run in that
' transaction. Each call returns a string array with a status in slot 0, where "-1" is taken as
' success and "0" as failure, and the rebuilt screen XML in slot 1. Request data lives in class
' fields that each call overwrites, so the Parent* and ScrXml* properties must be set before
' FnSetToDB or FnFetchFrmDB runs.
Imports System.Data.SqlClient
Imports System.Data
Imports WELNONO.CUS.BL
Imports WELNONO.CUS.DAL
Imports WELNONO.WELNONOGEN
Imports System.String
Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.OM

    ''' <summary>
    ''' Holds no request data between calls that a caller can rely on. Each public method refills
    ''' the fields below from its own XML before using them.
    ''' </summary>
    Public Class clsOM_CUSConstituent
        Dim objBL As New clsBl_Constituent
        Dim objdal As New clsDAL_Constituent
        Dim objWELNONOGEN As New clsWELNONOGEN
        Dim objGarranixConfig As New CBS_Config.CBS_Config
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        Dim objuna As New TTUnAuthorized.TTUnAuthorized
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objdraft As New TTDraft.DAL_Draft
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objTDll As New TTDeveloper.StrManip
        Dim objSys As New TTDeveloper.StrManip
        ''' <summary>
        ''' Filled in FnSetToDB with the whole request DataSet turned into XML.
        ''' </summary>
        Dim passval As String
        ''' <summary>
        ''' mode holds the evOprtnTag value that picks the branch in FnSetToDB and FnFetchFrmDB.
        ''' strerrmsg carries message text from step to step and is folded into the reply by
        ''' FuncSetXMLString.
        ''' </summary>
        Dim mode, strerrmsg, strlang As String
        Dim _ScrXmlSchema, _ScrXmlCaption As String
        Dim strconn As String
        ''' <summary>
        ''' Declared with upper bound 2, so each array has three slots, but only slots 0 (status)
        ''' and 1 (XML or message) are read or written. Each call that returns an array replaces it.
        ''' </summary>
        Dim StrRet(2), StrLRet(2), StrLclRet(2) As String
        ''' <summary>
        ''' strScrMnVal holds the record's ConsCode, which keys the pending-approval entries.
        ''' strPKID holds HDU_PK_ID, which keys drafts and pending entries. struniqueid is the
        ''' connection and transaction key.
        ''' </summary>
        Dim strScreen, strCrtdBy, strCrtdDt, struniqueid, strMnuid, strScrMnVal, StrOprBrID, strtxnflag, strPKID, strDispFields As String
        Dim strscreenxml, strMsgID, strapprove, strCrtdDtTm As String
        Dim _ParentMnuId, _ParentScrId, _ParentXML As String
        ''' <summary>
        ''' Keep the results of opening the connection and beginning the transaction. The methods
        ''' never test them.
        ''' </summary>
        Dim tranmode1, tranmode2 As Boolean
        ''' <summary>
        ''' Set to True by any step that returns "0". It decides between rollback and commit at the
        ''' end of FnSetToDB. It is reset only at the start of FnSetToDB.
        ''' </summary>
        Dim EFlag As Boolean
        Dim DsSel As New DataSet
        Dim dsdraft, dss, dssnew, dsby, ds1, dssupd As New DataSet
        Dim ds As DataSet
        Dim dss1, dshdr As New DataSet
        Dim dsreturn As DataSet
        Dim Dsparam As New DataSet
        Dim colparam As Collection
        ''' <summary>
        ''' Entity variables unpacked from the request XML. FnRtnEntColValue reads them,
        ''' FnChngEntColValues changes them, and FuncSetXMLString writes them back into every reply.
        ''' </summary>
        Dim ColnEntVar() As Collection
        ''' <summary>
        ''' Parses the request once for the entity variables and the detail DataSet, and once more
        ''' into dshdr for the header values. It copies the header's evBrId into
        ''' TBLCONTROL.HdnOprBrId and returns status "-1" with the rebuilt XML. It opens no
        ''' connection.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String) As String()
            Try
                Dim odsReturn As New DataSet
                Dim strRetXmlTemp(2) As String
                odsReturn.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, odsReturn, strerrmsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strXml, dshdr, odsReturn, strerrmsg)
                ' TBLCONTROL needs at least one row and dshdr's first table needs an evBrId
                ' column, or this line throws and the exception is rethrown unchanged.
                odsReturn.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = dshdr.Tables(0).Rows(0).Item("evBrId")
                strRetXmlTemp(0) = "-1"
                strRetXmlTemp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, odsReturn, strerrmsg)
                Return strRetXmlTemp
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Saves the screen under the transaction keyed by struniqueid. Depending on evOprtnTag it
        ''' inserts, updates, rejects, approves or writes a draft. allowoverride is passed through
        ''' to the table-layer insert and update calls. The status in slot 0 reflects whether the
        ''' transaction was committed.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Try
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The draft or pending-entry key. GC deletes the draft with it and GF updates the
                ' draft with it.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' ConsName is stored as the display text on draft and pending-approval entries.
                strDispFields = ds.Tables("CUS_tConstituent").Rows(0).Item("ConsName")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                EFlag = False
                ' Spaces are stripped after concatenation. For example, menu "M1", user "U7" and
                ' request time "T 5" become "M1U7T5". Two requests from the same user, menu and
                ' time produce the same key.
                struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Strings.Replace(struniqueid, " ", "")
                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID
                strScrMnVal = ds.Tables("CUS_tConstituent").Rows(0).Item("ConsCode")
                passval = objTDll.FnDSToXML(ds)
                strconn = objGarranixConfig.GetCnStr
                ' Opens the connection under the unique key. The Finally block closes it on every
                ' exit path, including the early returns inside the branches.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                ' NC and GC first run the code check. If the check returns "0", the method returns
                ' its message before any transaction begins. A check status other than "0" or
                ' "-1", or a tag that matches no branch, falls through to the end of the Try, and
                ' the function returns Nothing.
                If mode = "NC" Or mode = "GC" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' The business layer receives the XML rebuilt from the parsed DataSet, not the
                    ' raw request string.
                    StrLclRet = objBL.FnChkConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        strtxnflag = "Y"
                        ' The result of FnChkApprv chooses the path. "0" inserts the record only.
                        ' Any other status inserts it and also adds a pending-approval entry that
                        ' holds the screen XML.
                        StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                        ' The transaction begins only after the code check and the approval check.
                        ' Both of those run outside it.
                        tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommitted)
                        If StrLclRet(0) = "0" Then 'Trn_Blck
                            strapprove = "0"
                            dsby = ds.Copy
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            ' The insert gets the original request XML. dsby, with its
                            ' last-modified columns added, is not what is passed here.
                            StrLclRet = objdal.FuncCUS_sInsConstituent(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            strerrmsg = StrLclRet(1)
                        Else 'Trn_noblck
                            StrLclRet = objdal.FuncCUS_sInsConstituent(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            strerrmsg = StrLclRet(1)
                            strscreenxml = objTDll.FnDSToXML(ds)
                            ' When a parent menu id was set, the parent's pending entry is looked
                            ' up by this record's code and branch. If that lookup returns "0", the
                            ' parent entry is inserted from ParentXML first. Any other lookup
                            ' status goes straight to inserting this screen's own entry.
                            If _ParentMnuId <> "" Then 'Trn_ChildScreen
                                StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                                If StrLclRet(0) = "0" Then 'Trn_ctrU_1
                                    ' If the parent insert returns "-1", this screen's entry is
                                    ' inserted next. If it returns "0", EFlag forces a rollback
                                    ' and the child insert is skipped.
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If

                                    If StrLclRet(0) = "-1" Then 'Trn_ctrU_2
                                        StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                        If StrLclRet(0) = "0" Then
                                            EFlag = True
                                        End If
                                    End If
                                Else 'Trn_ctrU_2
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If
                            Else 'Trn_NoChildScreen
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                            End If
                        End If
                        ' The GC draft deletion runs inside the same transaction as the insert, so
                        ' the draft goes away only if the whole save commits.
                        If mode = "GC" Then
                            StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                            If StrRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                        ' One failed step anywhere above rolls back the insert, the pending
                        ' entries and the draft deletion together.
                        If EFlag = True Then
                            objtxn.FuncRollbackTransaction(struniqueid)
                        Else
                            objtxn.FuncCommitTransaction(struniqueid)
                        End If
                        ' The status is "-1" after a commit and "0" after a rollback.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        If EFlag = True Then
                            StrLclRet(0) = "0"
                        Else
                            StrLclRet(0) = "-1"
                        End If
                        Return StrLclRet
                    End If
                ElseIf mode = "MC" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    strtxnflag = "Y"
                    StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommitted)
                    If StrLclRet(0) = "0" Then
                        ' Copies the DataSet and adds LSTMODDT and LSTMODBY columns to the copy,
                        ' leaving ds itself untouched. FnAssignToDS throws if the first table
                        ' already has either column.
                        dsby = ds.Copy
                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncCUS_sUpdConstituent(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    Else
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' The result of this lookup on the record's own menu id decides the path.
                        ' "0" updates the table and inserts pending entries, as NC does. Any other
                        ' status calls FnUpdateUnAuth, which rewrites the existing entry with the
                        ' new screen XML and leaves the table unchanged.
                        StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                        If StrRet(0) = "0" Then
                            dsby = ds.Copy
                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                            StrLclRet = objdal.FuncCUS_sUpdConstituent(struniqueid, strXml, allowoverride)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                            ' Same parent-then-child ordering as the NC and GC path. ParentXML is
                            ' queued under the parent menu before this screen's own entry.
                            If _ParentMnuId <> "" Then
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
                                    End If
                                Else 'Trn_ctrU_2
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If
                            Else 'Trn_NoChildScreen
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If
                            End If
                        Else
                            ' The record's own entry is rewritten with the current display text,
                            ' screen XML, user and login date.
                            StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                    End If
                    ' The message is chosen from the last call's status and from EFlag, which
                    ' carries failures from earlier steps, so "P001" comes back only when the
                    ' transaction is committed.
                    If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    ' The rollback or commit comes after the reply XML has been built, so the
                    ' reply holds the P001 or E001 text whether or not the commit then succeeds.
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    Return StrLclRet
                ElseIf mode = "NF" Then
                    strscreenxml = objTDll.FnDSToXML(ds)
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommitted)
                    StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                    ' Only "-1" from the draft insert yields P005. StrLclRet(0) is already "-1" on
                    ' this branch, so EFlag stays False here.
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                    Else
                        ' Any status other than "-1" yields E001, but only "0" sets EFlag and
                        ' triggers a rollback. Any other status is returned unchanged after a
                        ' commit.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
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
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommitted)
                    StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    If StrLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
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
                    ' The transaction begins before either call, so the reject and the update roll
                    ' back together.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommitted)
                    strtxnflag = "Y"
                    ' The reject result sets EFlag, and then StrLclRet is replaced by the update
                    ' result. The message and the rollback decision cover both calls.
                    StrLclRet = objuna.FnReject(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                    If StrLclRet(0) = "0" Then 'Trn_Blck
                        EFlag = True
                    End If
                    StrLclRet = objdal.FuncCUS_sUpdConstituent(struniqueid, strXml, allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True
                    End If
                    ' P004 is reported only when the update returned "-1" and the earlier reject
                    ' did not fail.
                    If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"))
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                        StrLclRet(0) = "0"
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                        ' "-1" is forced only after a commit. After a rollback the caller gets
                        ' "0".
                        StrLclRet(0) = "-1"
                    End If
                    Return StrLclRet
                ElseIf mode = "A" Then 'Trn_Ent_Aprv
                    strtxnflag = "Y"
                    strMsgID = "E001"
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadUncommitted)
                    StrLclRet = objuna.FnApprove(struniqueid, strMnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                    'Trn_Ent_Aprv
                    If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                        EFlag = True
                    End If
                    If StrLclRet(0) = "1" Then
                        ' On "1", slot 1 holds XML whose first table's first cell is itself the
                        ' saved screen XML. That inner XML becomes ds, so the reply shows the
                        ' approved data rather than the request.
                        dssupd = objTDll.FnXMLToDS(StrLclRet(1))
                        ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0))
                        ds = ds1.Copy
                        ' Column 0 held the nested XML, so copying starts at index 1. With three
                        ' columns, i runs from 1 to 2 and adds two string columns to the first
                        ' table of ds. A column whose name already exists there makes Columns.Add
                        ' throw, and the Catch below rolls back.
                        For i As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDS(ds, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i))
                        Next
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        ' The update is given the original request XML, not the rebuilt ds.
                        StrLclRet = objdal.FuncCUS_sUpdConstituent(struniqueid, strXml, allowoverride)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        ' The pending entry is removed only after the update, in the same
                        ' transaction, so a failed update rolls back the removal too.
                        StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                        If StrLclRet(0) = "0" Then
                            EFlag = True
                        End If
                        ' P003 needs both calls to succeed. Otherwise the status is forced to "0",
                        ' E001 stays selected and the transaction is rolled back.
                        If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                            strMsgID = "P003"
                        Else
                            StrLclRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "2" Then
                        ' Status "2" is reported as success ("-1") with P014, and the transaction
                        ' commits without any table update.
                        strMsgID = "P014"
                        StrLclRet(0) = "-1"
                    ElseIf StrLclRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf StrLclRet(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf StrLclRet(0) = "5" Then
                        strMsgID = "P008"
                    End If
                    ' IIf picks the message category: "ERROR" only for E001 and "PROCESS" for
                    ' every other id. The text is always read with the "en-US" resource culture,
                    ' not the user's language.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, IIf(strMsgID = "E001", "ERROR", "PROCESS"), objTDll.FNReadResource(strMsgID, "en-US", "MSG"))
                    If EFlag = True Then
                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else
                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    ' The reply is built after the commit or rollback and carries the accumulated
                    ' message.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            Catch
                ' An exception from any step rolls back whatever work the key's transaction holds
                ' and is then rethrown. The Finally block still closes the connection.
                objtxn.FuncRollbackTransaction(struniqueid)
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function
        ''' <summary>
        ''' Loads data for the screen according to evOprtnTag. M looks for a pending version before
        ''' the table row. N runs the code check. G loads a draft and U loads a pending entry, both
        ''' by HDU_PK_ID. H and V read alternative selects. Most loaded paths also fetch the
        ''' record's status into the entity variables.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String) As String()
            Try

                colparam = New Collection
                Dim dtpk1 As New DataTable
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ' Read before the tag is examined, so every mode needs a TBLCONTROLDEF table with
                ' at least one row.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strDispFields = ds.Tables("CUS_tConstituent").Rows(0).Item("ConsName")
                strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
                struniqueid = Strings.Replace(struniqueid, " ", "")
                ds.Tables("TBLCONTROL").Rows(0).Item("HdnOprBrId") = StrOprBrID
                strScrMnVal = ds.Tables("CUS_tConstituent").Rows(0).Item("ConsCode")
                strconn = objGarranixConfig.GetCnStr
                ' The connection is opened but no transaction is begun here. Every read runs on
                ' the plain connection under the unique key.
                tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
                objuna.FuncInitComp()

                ' M first runs the modify check. "0" returns its message at once. "-1" continues
                ' to the lookup of a pending entry for this code, menu and branch.
                If mode = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkModConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strMnuid, strScrMnVal, StrOprBrID)
                        ' Status "6" from the lookup adds Prc010 to the reply. Slot 0 keeps the
                        ' "-1" from the check, and no data is loaded.
                        If StrLRet(0) = "6" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Prc010", "PROCESS", objTDll.FNReadResource("Prc010", "en-US", "MSG"))
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        ElseIf StrLRet(0) <> "0" Then
                            ' Any status other than "0" or "6" means a pending version is shown.
                            ' Its nested screen XML is unpacked, and only ConsCode, ConsName and
                            ' SeqOrder replace the request's values in ds.Tables(0), which must be
                            ' the constituent table.
                            dsreturn = objTDll.FnXMLToDS(StrLRet(1))
                            dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0))
                            ds.Tables(0).Rows(0).Item("ConsCode") = dss1.Tables(0).Rows(0).Item("ConsCode")
                            ds.Tables(0).Rows(0).Item("ConsName") = dss1.Tables(0).Rows(0).Item("ConsName")
                            ds.Tables(0).Rows(0).Item("SeqOrder") = dss1.Tables(0).Rows(0).Item("SeqOrder")
                            ' Lets the shared record-status routine update the entity variables
                            ' for this screen, code and mode before the status columns are copied
                            ' in below.
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                            Dim dds As New DataSet
                            ' If this returns "-1", its first row supplies SendToEdit, LstModBy
                            ' and LstModDt, which are copied into the evRecModifiedStatus,
                            ' evModifiedBy and evModifiedDate entity variables. Any other status
                            ' leaves those variables as they were.
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("CUS_tConstituent").Rows(0).Item("ConsCode"))
                            If StrLclRet(0) = "-1" Then
                                dds = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dds.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dds.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dds.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' "0" from the lookup means the table row is read. The select result
                            ' arrives as XML and is turned into a DataSet. A result with no tables
                            ' returns "-1" with the request XML unchanged.
                            DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstituent(struniqueid, strScrMnVal))
                            If DsSel.Tables.Count > 0 Then
                                dss = DsSel.Copy
                                FnAssignToDS(dss, "ConsCode", strScrMnVal)
                                ' A copy is added because a DataTable can belong to only one
                                ' DataSet. Adding the original would throw, since it still belongs
                                ' to ds.
                                dtpk1 = ds.Tables("TBLCONTROLDEF").Copy
                                dss.Tables.Add(dtpk1)
                                ' The select's table is renamed so that later lookups by name and
                                ' the serialised reply find it as CUS_tConstituent.
                                dss.Tables(0).TableName = "CUS_tConstituent"
                                dss.DataSetName = "DETAIL"
                                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                                Dim dds As New DataSet
                                ' Looks up the status with the code from the request's ds, which
                                ' matches the code written into dss just above.
                                StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("CUS_tConstituent").Rows(0).Item("ConsCode"))
                                If StrLclRet(0) = "-1" Then
                                    dds = objTDll.FnXMLToDS(StrLclRet(1))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dds.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dds.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dds.Tables(0).Rows(0).Item("LstModDt"))
                                End If
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                                StrLclRet(0) = "-1"
                            Else
                                StrLclRet(0) = "-1"
                                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        End If
                    End If
                    Return StrLclRet
                ElseIf mode = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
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
                ElseIf mode = "G" Then
                    ' The draft is read by HDU_PK_ID. The first cell of the first row holds the
                    ' saved screen XML, which is unpacked once more below.
                    StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                    dsdraft = objTDll.FnXMLToDS(StrLclRet(1))
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0))
                        ' The draft key is stamped back into the loaded XML, so a later GF or GC
                        ' call from this screen targets the same draft. When no draft row exists,
                        ' the request comes back with status "0".
                        dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                        Return StrLclRet
                    Else
                        StrLclRet(0) = "0"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    End If
                ElseIf mode = "U" Then
                    ' The pending entry is fetched by HDU_PK_ID, and its first cell holds the
                    ' stored screen XML. The code taken from it replaces strScrMnVal, so the
                    ' status lookups refer to that pending record rather than to the request.
                    StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                    dss = objTDll.FnXMLToDS(StrLclRet(1))
                    dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                    strScrMnVal = dssnew.Tables("CUS_tConstituent").Rows(0).Item("ConsCode")
                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                    Dim dds As New DataSet
                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables("CUS_tConstituent").Rows(0).Item("ConsCode"))
                    If StrLclRet(0) = "-1" Then
                        dds = objTDll.FnXMLToDS(StrLclRet(1))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dds.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dds.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dds.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    ' Reported as success whatever the status lookup returned, and the reply is
                    ' built from the pending data.
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                    Return StrLclRet
                ElseIf mode = "H" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' H selects by HDU_PK_ID rather than by code. When the result has no tables,
                    ' the array from the last call that filled StrLclRet is returned as it stands.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstituent_H(struniqueid, strPKID))
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy
                        ' Adds a ConsCode column holding the request's code to the select's first
                        ' table. This throws if that table already has a ConsCode column.
                        FnAssignToDS(dss, "ConsCode", strScrMnVal)
                        dss.Tables(0).TableName = "CUS_tConstituent"
                        dss.DataSetName = "DETAIL"
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                        Dim dds As New DataSet
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tConstituent").Rows(0).Item("ConsCode"))
                        If StrLclRet(0) = "-1" Then
                            dds = objTDll.FnXMLToDS(StrLclRet(1))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dds.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dds.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dds.Tables(0).Rows(0).Item("LstModDt"))
                        End If
                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    End If
                    Return StrLclRet
                ElseIf mode = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objBL.FnChkModConsCode(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If StrLclRet(0) = "0" Then
                        strerrmsg = StrLclRet(1)
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return StrLclRet
                    ElseIf StrLclRet(0) = "-1" Then
                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstituent_Vw(struniqueid, strScrMnVal))
                        If DsSel.Tables.Count > 0 Then
                            dss = DsSel.Copy
                            FnAssignToDS(dss, "ConsCode", strScrMnVal)
                            dss.Tables(0).TableName = "CUS_tConstituent"
                            dss.DataSetName = "DETAIL"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"))
                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, mode, StrOprBrID, "N", "N")
                            Dim dds As New DataSet
                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables(0).Rows(0).Item("ConsCode"))
                            If StrLclRet(0) = "-1" Then
                                dds = objTDll.FnXMLToDS(StrLclRet(1))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dds.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dds.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dds.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                        Else
                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                            StrLclRet(1) = strerrmsg
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                        Return StrLclRet
                    End If
                End If

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(struniqueid)
            End Try
        End Function
        Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String) As String
        End Function
        ''' <summary>
        ''' Marks the screen as a top-level parent or not from the IsParent value in the first row
        ''' of the first table, then returns "-1" with the rebuilt XML. It opens no connection, and
        ''' the control and event names are not read.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            If ds.Tables(0).Rows(0).Item("IsParent") = True Then
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")
            Else
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
            End If
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet
        End Function
        Public Property ParentScrId() As String
            Get
                ParentScrId = _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property
        ''' <summary>
        ''' When non-empty, FnSetToDB queues a pending entry under this menu id ahead of the
        ''' screen's own entry in the NC, GC and MC paths.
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
        ''' The XML stored in the parent's pending entry when ParentMnuId is set.
        ''' </summary>
        Public Property ParentXML() As String
            Get
                ParentXML = _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
        ''' <summary>
        ''' Copied into objBL before each business-rule check in the NC, GC, MC, M, N, H and V
        ''' paths.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                ScrXmlCaption = _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property
        ''' <summary>
        ''' Passed to FuncGetXMLString for every parse, and copied into objBL before business-rule
        ''' checks and approvals.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                ScrXmlSchema = _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Adds a string column named ItmName to the first table of DSet and writes ItmVal into its
        ''' first row. The table needs at least one row and no column with that name already. A
        ''' DBNull argument fails on conversion to String, and any error is rethrown to the caller.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class
End Namespace
