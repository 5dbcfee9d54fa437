' Saves and loads one image-type record for a screen that exchanges XML messages. Each public call
' parses the incoming XML into an entity collection and a DataSet, reads header values such as
' user, menu, branch and operation tag, and then branches on that tag. FnSetToDB writes the
' record, a pending copy or a draft inside a transaction on a connection keyed by a per-request
' id. FnFetchFrmDB reads the record, a pending copy, a draft or a record selected by HDU_PK_ID on
' the same kind of connection without a transaction, and both close the connection in a Finally
' block. Results return as a string array whose element 0 is a status code and element 1 is the
' re-serialized screen XML with any appended messages; per-call values live in class fields, so
' the schema and caption properties must be set first and each call overwrites what the previous
' one left.
Option Explicit On

Imports System.Data
Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.OM
Public Class clsCUSImages
    '---- create a instance for business objects
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config()
    Private objBL As New WELNONO.CUS.BL.clsBL_Images
    Private objdal As New WELNONO.CUS.DAL.clsDAL_Images
    Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN()
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private objSys As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Connection and transaction registry addressed by struniqueid; create, begin, commit,
    ''' rollback and close must all receive the same id string or they refer to different
    ''' connections.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

    Private strFetch As String
    Private strerrmsg As String

    Private strconn As String
    ''' <summary>
    ''' Upper bound 2 gives each of these arrays three elements; only index 0 (status code) and
    ''' index 1 (XML or message payload) are filled by this class.
    ''' </summary>
    Private StrRet(2) As String
    Private strScreen As String
    ''' <summary>
    ''' Holds the latest callee result and is reassigned by nearly every call in FnSetToDB and
    ''' FnFetchFrmDB, so each status test reads the result of the call just before it.
    ''' </summary>
    Private StrLclRet(2) As String
    Private StrLRet(2) As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Key of the per-request connection, built from menu id, user id and request date-time with
    ''' spaces removed.
    ''' </summary>
    Private struniqueid As String
    Private strScrMnVal As String

    Private strScrMnVal1 As String
    Private strCrtdDtTm As String
    Private strmode As String
    Private passval As String
    Private mode As String
    Private Returnval As String
    Private strtxnflag As String
    Private strScrChangXML As String
    Private strPKID As String
    Private strDispFields As String
    Private strscreenxml As String
    Private strMsgID As String
    Private strmnuid As String

    Private strapprove As String
    Private strlang As String
    Private StrOprBrID As String

    Dim IT As Integer
    ''' <summary>
    ''' Error flag: set when a callee returns status "0"; in FnSetToDB it chooses rollback over
    ''' commit.
    ''' </summary>
    Dim EFlag As Boolean

    ''' <summary>
    ''' ds1 receives the pending screen XML during approval before it is copied into ds; dsby
    ''' receives copies of ds with audit columns added.
    ''' </summary>
    Private dsby, ds1 As New DataSet
    Private dssupd As New DataSet
    Private dsdraft As New DataSet
    Private dss As New DataSet
    Private Dsparam As New DataSet
    Private dssnew As New DataSet
    Private DsSel As New DataSet
    Private dss1 As New DataSet
    Private tranmode1, tranmode2 As Boolean

    ''' <summary>
    ''' Starts as Nothing; every method parses strXml into it before touching its tables.
    ''' </summary>
    Private ds As DataSet
    Private dshdr As DataSet
    Private dsreturn As DataSet
    ''' <summary>
    ''' Entity collection filled from the XML header; read through FnRtnEntColValue, changed through
    ''' FnChngEntColValues, and written back together with a DataSet by FuncSetXMLString.
    ''' </summary>
    Private ColnEntVar(2) As Collection
    Private colparam As Collection

    ''' <summary>
    ''' Schema handed to the XML parser and to objBL and objdal; it is set only through the
    ''' ScrXmlSchema property.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    ''' <summary>
    ''' When non-empty, saves that queue a pending record first look for a pending entry under this
    ''' parent menu and may file _ParentXML there.
    ''' </summary>
    Private _ParentMnuId As String
    Private _ParentXML As String

    ''' <summary>
    ''' Parses strXml with the schema into ColnEntVar and dsInit, parses it again into the header
    ''' DataSet dshdr, copies the branch id evBrId into TBLCONTROL.HdnOprBrId, and returns status
    ''' "-1" with the re-serialized XML. TBLCONTROL and the first table of dshdr each need a row 0,
    ''' or the indexers throw and the exception is rethrown.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String) As String()
        Try

            Dim dsInit As New DataSet()
            Dim strInit(2) As String

            ' DETAIL is the same DataSet name that FnFetchFrmDB gives to the DataSets it builds
            ' before serializing them.
            dsInit.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsInit, strerrmsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXml, dshdr, dsInit, strerrmsg)
            dsInit.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = dshdr.Tables(0).Rows(0)("evBrId")

            strInit(0) = "-1"
            strInit(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsInit, strerrmsg)
            FnInitPage = strInit

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves by the operation tag evOprtnTag. NC and GC call the insert, MC the update, NF and GF
    ''' store a draft, R calls FnReject and A calls FnApprove. Each branch begins its own
    ''' read-committed transaction and commits or rolls back before returning. An exception rolls
    ''' back and rethrows, and Finally closes the connection. allowoverride goes unchanged to the
    ''' data-layer insert and update calls.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")

            ' HDU_PK_ID identifies a draft; GC deletes and GF rewrites the draft with this key.
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' For menu id MNU1, user USR9 and a date-time value of "20 30" the key is
            ' MNU1USR92030; FnFetchFrmDB builds the key in the same way.
            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            passval = objTDll.FnDSToXML(ds)
            ' Row 0 of CUS_tImg must exist. ImgDescr becomes the display text stored with pending
            ' entries and drafts, and ImgType becomes strScrMnVal, the record key passed to the
            ' pending-entry calls.
            strDispFields = ds.Tables("CUS_tImg").Rows(0).Item("ImgDescr")
            ds.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = StrOprBrID

            strScrMnVal = ds.Tables("CUS_tImg").Rows(0).Item("ImgType")
            strconn = objBbkConfig.GetCnStr

            ' The connection is opened before the branching, so the early validation exit also
            ' reaches the Finally that closes it.
            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            Dim index, i As Integer
            ' Cleared here because EFlag is a field and otherwise keeps its value from an earlier
            ' call.
            EFlag = False
            ' NC and GC share the insert path; GC differs only in deleting its draft afterwards.
            If mode = "NC" Or mode = "GC" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' FnChkInsImgType validates the insert. Status "0" returns its message text as the
                ' error list before any transaction is begun; status "-1" continues to the save.
                StrLclRet = objBL.FnChkInsImgType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    FnSetToDB = StrLclRet
                    Exit Function

                ElseIf StrLclRet(0) = "-1" Then
                    ' FnChkApprv status "0" takes the direct insert; any other status inserts and
                    ' also files a pending entry.
                    StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)
                    ' The transaction starts after the approval check, so FnChkApprv runs outside
                    ' it.
                    tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommited)

                    If StrLclRet(0) = "0" Then
                        strapprove = "0"

                        ' FnAssignToDS adds columns to the first table of its argument, so working
                        ' on a copy leaves ds unchanged for the XML that is returned.
                        dsby = ds.Copy()
                        Call FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        Call FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                        ' The insert receives the original strXml, not the serialized ds.
                        StrLclRet = objdal.FuncCUS_sInsImage(struniqueid, strXml, allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True

                        End If
                        strerrmsg = StrLclRet(1)



                    Else
                        StrLclRet = objdal.FuncCUS_sInsImage(struniqueid, strXml, allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True

                        End If
                        strerrmsg = StrLclRet(1)


                        '-----------------------
                        ' Handling the approve mode in UnAuthorized table
                        '-----------------------
                        strscreenxml = objTDll.FnDSToXML(ds)
                        ' With a parent menu set and the parent lookup returning "0", the entry is
                        ' filed under the parent menu with _ParentXML. If that insert returns
                        ' "-1", a second entry is filed under this menu with this screen's XML.
                        ' Any other lookup status, or an empty parent menu, files only this
                        ' screen's entry.
                        If Not _ParentMnuId = "" Then



                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                                If StrLclRet(0) = "-1" Then


                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If

                                End If
                            Else

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                            End If

                        Else

                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If

                        '------------------------------------------

                    End If

                    ' A "0" from the draft delete sets EFlag and rolls back the whole save, insert
                    ' included.
                    If mode = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(struniqueid, strPKID)
                        If StrRet(0) = "0" Then
                            EFlag = True
                        End If
                    End If
                    ' One failed step anywhere above rolls back every write made in this branch.
                    If EFlag = True Then

                        objtxn.FuncRollbackTransaction(struniqueid)
                    Else

                        objtxn.FuncCommitTransaction(struniqueid)
                    End If
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    ' Reports "0" when any step failed and "-1" otherwise, whatever the last
                    ' callee returned.
                    If EFlag = True Then StrLclRet(0) = "0" Else StrLclRet(0) = "-1"
                    FnSetToDB = StrLclRet
                    Exit Function

                End If

            ElseIf mode = "MC" Then

                objdal.ScrXmlSchema = _ScrXmlSchema

                '----- INITIALISING THE TRANSACTION FLAG
                strtxnflag = "Y"
                ' Same approval check as the insert path. Status "0" updates the record directly;
                ' otherwise the branch looks up a pending entry for this record under this menu.
                StrLclRet = objuna.FnChkApprv(struniqueid, strmnuid)


                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommited)

                If StrLclRet(0) = "0" Then
                    dsby = ds.Copy()
                    Call FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                    Call FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)


                    StrLclRet = objdal.FuncCUS_sUpdImage(struniqueid, strXml, allowoverride)

                    If StrLclRet(0) = "0" Then
                        EFlag = True

                    End If


                Else
                    '------------------------------------

                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' Lookup status "0" updates the image record and files a new pending entry,
                    ' with the same parent-menu handling as the insert path. Any other status
                    ' rewrites the existing pending entry through FnUpdateUnAuth and leaves the
                    ' record itself untouched.
                    StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)

                    If StrRet(0) = "0" Then
                        dsby = ds.Copy()
                        Call FnAssignToDS(dsby, "LSTMODDT", strCrtdDt)
                        Call FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)
                        StrLclRet = objdal.FuncCUS_sUpdImage(struniqueid, strXml, allowoverride)

                        If StrLclRet(0) = "0" Then
                            EFlag = True

                        End If

                        If Not _ParentMnuId = "" Then
                            StrLclRet = objuna.FnFetchFrmUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID)
                            If StrLclRet(0) = "0" Then
                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, _ParentMnuId, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, _ParentXML)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                                If StrLclRet(0) = "-1" Then
                                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                    If StrLclRet(0) = "0" Then
                                        EFlag = True
                                    End If
                                End If

                            Else

                                StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                                If StrLclRet(0) = "0" Then
                                    EFlag = True
                                End If

                            End If

                        Else
                            StrLclRet = objuna.FnInsertUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strCrtdBy, strCrtdDt, strscreenxml)
                            If StrLclRet(0) = "0" Then
                                EFlag = True
                            End If
                        End If
                    Else

                        ' Pending entry is rewritten with the current screen XML, display text and
                        ' audit user and date.
                        StrLclRet = objuna.FnUpdateUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                        If StrLclRet(0) = "0" Then
                            EFlag = True

                        End If

                    End If
                End If
                ' The caller gets "-1" with P001 only when the last result is "-1" and no step
                ' failed; otherwise it gets "0" with E001. Example: the update returns "-1" but
                ' the pending insert returns "0", so EFlag is True, the caller sees "0" with E001
                ' and the transaction rolls back.
                If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                    'errors are appended to the strerrmsg
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    ' The raw message list is replaced by the serialized XML, which carries the
                    ' appended messages.
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                If EFlag = True Then

                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                FnSetToDB = StrLclRet
                Exit Function

            ElseIf mode = "NF" Then

                ' Drafts keep the whole serialized screen so that the G fetch can restore it
                ' later.
                strscreenxml = objTDll.FnDSToXML(ds)


                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommited)


                ' Draft is keyed by screen id, ImgType and branch. Status "-1" appends P005; any
                ' other status appends P026 under the validation type.
                StrLclRet = objdraft.FnInsertDraft(struniqueid, strScreen, strScrMnVal, StrOprBrID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    'errors are appended to the strerrmsg
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "validation", objTDll.FNReadResource("P026", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
                ' EFlag is not changed in the NF branch, so it is still False from the reset and
                ' this branch always commits.
                If EFlag = True Then

                    objtxn.FuncRollbackTransaction(struniqueid)
                Else
                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                FnSetToDB = StrLclRet
                Exit Function

            ElseIf mode = "GF" Then


                ' Rewrites the draft identified by HDU_PK_ID instead of inserting a new one.
                strscreenxml = objTDll.FnDSToXML(ds)

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommited)

                StrLclRet = objdraft.FnUpdateDraft(struniqueid, strPKID, strDispFields, strscreenxml, strCrtdBy, strCrtdDt)
                If StrLclRet(0) = "-1" Then
                    'errors are appended to the strerrmsg
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                ' GF decides by the status itself rather than EFlag: "-1" commits and anything
                ' else rolls back.
                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else


                    objtxn.FuncRollbackTransaction(struniqueid)
                End If
                FnSetToDB = StrLclRet
                Exit Function

            ElseIf mode = "R" Then
                '-----------------
                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommited)

                ''======================================reject 3.0
                strtxnflag = "Y"
                ' The reject result sets EFlag. StrLclRet is then overwritten by the update, so
                ' the message below and the status reflect both through EFlag.
                StrLclRet = objuna.FnReject(struniqueid, strmnuid, strScrMnVal, StrOprBrID)

                If StrLclRet(0) = "0" Then
                    EFlag = True

                End If

                ' Runs with the original strXml even when the reject step has already failed.
                StrLclRet = objdal.FuncCUS_sUpdImage(struniqueid, strXml, allowoverride)

                ''-------------------------------------------------REJECT 3.0 ENDS
                If StrLclRet(0) = "0" Then
                    EFlag = True

                End If
                ' Example: reject "-1" and update "-1" leave EFlag False, so P004 is appended, the
                ' transaction commits and the caller gets "-1". A "0" from either call gives E001,
                ' a rollback and status "0".
                If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                    'errors are appended to the strerrmsg
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "PROCESS", objTDll.FNReadResource("P004", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", "en-US", "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If
                ' Status "-1" is forced only when the transaction commits; after a rollback the
                ' caller gets "0".
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                    StrLclRet(0) = "0"
                Else

                    objtxn.FuncCommitTransaction(struniqueid)
                    StrLclRet(0) = "-1"
                End If
                FnSetToDB = StrLclRet
                Exit Function

            ElseIf mode = "A" Then

                ''======================================Approve 2.0

                strtxnflag = "Y"
                ' E001 is the default message id. It is kept for any FnApprove status the chain
                ' below does not map, and when a step fails in the status "1" path.
                strMsgID = "E001"

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommited)

                StrLclRet = objuna.FnApprove(struniqueid, strmnuid, strScrMnVal, StrOprBrID, strCrtdBy, strCrtdDt)
                ' Only statuses "1" and "2" leave EFlag clear. Every other status rolls back,
                ' including the mapped "3", "4" and "5".
                If StrLclRet(0) <> "1" And StrLclRet(0) <> "2" Then
                    EFlag = True

                End If

                If StrLclRet(0) = "1" Then
                    ' Status "1" carries XML whose first table row 0 holds the pending screen XML
                    ' in column 0 and extra values in later columns. The screen XML becomes ds,
                    ' and each later column is added to ds by FnAssignToDS, so those names must
                    ' not already exist in the first table of ds.
                    dssupd = objTDll.FnXMLToDS(StrLclRet(1), "")
                    ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                    ds = ds1.Copy()
                    For index = 1 To dssupd.Tables(0).Columns.Count - 1

                        Call FnAssignToDS(ds, dssupd.Tables(0).Columns(index).ToString, dssupd.Tables(0).Rows(0).Item(index))

                    Next
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' The record is updated from the rebuilt ds, not from strXml. The pending
                    ' entry is then deleted in the same transaction, so a failure in either undoes
                    ' both.
                    StrLclRet = objdal.FuncCUS_sUpdImage(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), allowoverride)
                    If StrLclRet(0) = "0" Then
                        EFlag = True

                    End If

                    StrLclRet = objuna.FnDeleteUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)

                    If StrLclRet(0) = "0" Then
                        EFlag = True

                    End If

                    ' Delete status "-1" with no earlier failure selects P003; otherwise the
                    ' status becomes "0" and E001 stays.
                    If StrLclRet(0) = "-1" AndAlso EFlag = False Then
                        strMsgID = "P003"
                    Else
                        StrLclRet(0) = "0"
                    End If
                ElseIf StrLclRet(0) = "2" Then
                    ' Status "2" commits and is reported as "-1" with P014; statuses "3" to "5"
                    ' keep their own code in element 0 after the rollback.
                    strMsgID = "P014"
                    StrLclRet(0) = "-1"
                ElseIf StrLclRet(0) = "3" Then
                    strMsgID = "P007"
                ElseIf StrLclRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf StrLclRet(0) = "5" Then
                    strMsgID = "P008"

                End If
                ' The message is appended under the PROCESS type for every code but E001, a
                ' failed approval.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, IIf(strMsgID = "E001", "ERROR", "PROCESS"), objTDll.FNReadResource(strMsgID, "en-US", "MSG"), "")
                If EFlag = True Then
                    objtxn.FuncRollbackTransaction(struniqueid)
                Else

                    objtxn.FuncCommitTransaction(struniqueid)
                End If
                ' Built after the commit or rollback, from ds, which in the status "1" path is the
                ' rebuilt pending copy.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)


                FnSetToDB = StrLclRet
                Exit Function


            End If
        Catch ex As Exception
            ' Rolls back whatever transaction the failed branch opened, then rethrows; Finally
            ' still closes the connection.
            objtxn.FuncRollbackTransaction(struniqueid)
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try
    End Function


    ''' <summary>
    ''' Loads data by operation tag. M and V read the stored record after the modify validation, N
    ''' only validates, G loads a draft, U loads a pending entry, and H selects by HDU_PK_ID through
    ''' FuncCUS_sSelImage_H. A connection keyed by struniqueid is opened without a transaction and
    ''' closed in Finally. Several read paths also copy record-status values from FnFetchRecStatus
    ''' into the entity collection before serializing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String) As String()
        Try
            Dim strOprntag As String
            Dim tbl As DataTable

            colparam = New Collection

            tbl = New DataTable

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strOprntag = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            struniqueid = strmnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Replace(struniqueid, " ", "")
            strDispFields = ds.Tables("CUS_tImg").Rows(0).Item("ImgDescr")
            ds.Tables("TBLCONTROL").Rows(0)("HdnOprBrId") = StrOprBrID
            strScrMnVal = ds.Tables("CUS_tImg").Rows(0).Item("ImgType")

            strconn = objBbkConfig.GetCnStr


            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)
            ' Initialises objuna before the pending-entry lookups that follow.
            objuna.FuncInitComp()

            If strOprntag = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnChkModImgType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                ElseIf StrLclRet(0) = "-1" Then
                    ' After validation passes, the pending lookup picks the source: "6" returns
                    ' only message P010, any other non-"0" status shows the pending copy, and "0"
                    ' reads the stored record.
                    StrLRet = objuna.FnFetchFrmUnAuth(struniqueid, strmnuid, strScrMnVal, StrOprBrID)

                    If StrLRet(0) = "6" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    ElseIf StrLRet(0) <> "0" Then

                        ' The pending XML is nested: the first cell of the outer result holds the
                        ' screen XML. Its ImgType and ImgDescr overwrite row 0 of the first table
                        ' of ds, which must therefore be CUS_tImg.
                        dsreturn = objTDll.FnXMLToDS(StrLRet(1), "")
                        dss1 = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "")

                        ds.Tables(0).Rows(0).Item("ImgType") = dss1.Tables(0).Rows(0).Item("ImgType")
                        ds.Tables(0).Rows(0).Item("ImgDescr") = dss1.Tables(0).Rows(0).Item("ImgDescr")

                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprntag, StrOprBrID, "N", "N")

                        Dim dsTempdsRecStat As New DataSet

                        ' On status "-1", row 0 of the returned XML supplies SendToEdit, LstModBy
                        ' and LstModDt to the entity collection; element 0 returned to the caller
                        ' is this call's status.
                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("CUS_tImg").Rows(0).Item("ImgType"))

                        If StrLclRet(0) = "-1" Then
                            dsTempdsRecStat = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTempdsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTempdsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTempdsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                        End If


                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else

                        ' A table already in ds cannot be added to a second DataSet, so
                        ' TBLCONTROLDEF is copied before it is appended. Renaming the first table
                        ' to CUS_tImg and the DataSet to DETAIL gives the serialized XML the same
                        ' names that ds has.
                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelImage(struniqueid, strScrMnVal), "")
                        If DsSel.Tables.Count > 0 Then

                            dss = DsSel.Copy()
                            'assign the description of the master and reconcile for display purpose
                            Call FnAssignToDS(dss, "ImgType", strScrMnVal)
                            tbl = ds.Tables("TBLCONTROLDEF").Copy()
                            dss.Tables.Add(tbl)
                            dss.Tables(0).TableName = "CUS_tImg"
                            dss.DataSetName = "DETAIL"

                            ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprntag, StrOprBrID, "N", "N")
                            Dim dsTempDsRecStat As New DataSet


                            StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tImg").Rows(0).Item("ImgType"))
                            If StrLclRet(0) = "-1" Then
                                dsTempDsRecStat = objTDll.FnXMLToDS(StrLclRet(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTempDsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTempDsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTempDsRecStat.Tables(0).Rows(0).Item("LstModDt"))

                            End If

                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                            ' Forces "-1", overriding the FnFetchRecStatus result.
                            StrLclRet(0) = "-1"
                        Else
                            ' An empty select returns the incoming screen unchanged with status
                            ' "-1".
                            StrLclRet(0) = "-1"
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If


                    End If

                End If

                FnFetchFrmDB = StrLclRet
                Exit Function


            ElseIf strOprntag = "N" Then
                ' Only the insert validation runs here. Both outcomes return ds unchanged apart
                ' from messages: "0" with the validation messages, or "-1" with whatever text the
                ' check returned.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnChkInsImgType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                ElseIf StrLclRet(0) = "-1" Then

                    strerrmsg = StrLclRet(1)
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    FnFetchFrmDB = StrLclRet
                    Exit Function

                End If

            ElseIf strOprntag = "G" Then

                ' The first cell of the draft row holds the saved screen XML. HDU_PK_ID is written
                ' back so that a later GF or GC save targets this draft. Element 0 keeps the
                ' FnGetDraft status when a row exists and becomes "0" when none does.
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                Else
                    StrLclRet(0) = "0"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function
                End If

            ElseIf strOprntag = "U" Then
                Dim dsTempDsrecSatue As New DataSet

                ' Loads a pending entry by HDU_PK_ID. Its nested screen XML replaces ds entirely,
                ' and its ImgType replaces strScrMnVal before the status lookups. A result with no
                ' row 0 makes the indexer throw, and the Catch rethrows it.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                strScrMnVal = dssnew.Tables("CUS_tImg").Rows(0).Item("ImgType")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprntag, StrOprBrID, "N", "N")
                StrLclRet = objdal.FnFetchRecStatus(struniqueid, dssnew.Tables("CUS_tImg").Rows(0).Item("ImgType"))

                If StrLclRet(0) = "-1" Then
                    dsTempDsrecSatue = objTDll.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsTempDsrecSatue.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsTempDsrecSatue.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsTempDsrecSatue.Tables(0).Rows(0).Item("LstModDt"))
                End If

                ' Forced to "-1" whatever FnFetchRecStatus returned.
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                FnFetchFrmDB = StrLclRet
                Exit Function

            ElseIf strOprntag = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema

                ' Selects by HDU_PK_ID instead of ImgType; unlike the M path, no TBLCONTROLDEF
                ' table is appended to the result.
                DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelImage_H(struniqueid, strPKID), "")
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy()
                    'assign the description of the master and reconcile for display purpose
                    Call FnAssignToDS(dss, "ImgType", strScrMnVal)
                    dss.Tables(0).TableName = "CUS_tImg"
                    dss.DataSetName = "DETAIL"

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprntag, StrOprBrID, "N", "N")
                    Dim DsTempVar As New DataSet


                    StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tImg").Rows(0).Item("ImgType"))
                    If StrLclRet(0) = "-1" Then
                        DsTempVar = objTDll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsTempVar.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsTempVar.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsTempVar.Tables(0).Rows(0).Item("LstModDt"))

                    End If

                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If



                FnFetchFrmDB = StrLclRet
                Exit Function
            ElseIf strOprntag = "V" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnChkModImgType(objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), struniqueid)

                If StrLclRet(0) = "0" Then
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    FnFetchFrmDB = StrLclRet
                    Exit Function

                ElseIf StrLclRet(0) = "-1" Then
                    ' Reads through FuncCUS_sSelImage_VW by ImgType. P001 is appended along with
                    ' the data; an empty result gives status "0" with P019.
                    DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelImage_VW(struniqueid, strScrMnVal), "")
                    If DsSel.Tables.Count > 0 Then
                        dss = DsSel.Copy()
                        'assign the description of the master and reconcile for display purpose
                        Call FnAssignToDS(dss, "ImgType", strScrMnVal)
                        dss.Tables(0).TableName = "CUS_tImg"
                        dss.DataSetName = "DETAIL"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTDll.FNReadResource("P001", "en-US", "MSG"), "")
                        ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOprntag, StrOprBrID, "N", "N")
                        Dim DsTempDsRecStat As New DataSet


                        StrLclRet = objdal.FnFetchRecStatus(struniqueid, dss.Tables("CUS_tImg").Rows(0).Item("ImgType"))
                        If StrLclRet(0) = "-1" Then
                            DsTempDsRecStat = objTDll.FnXMLToDS(StrLclRet(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsTempDsRecStat.Tables(0).Rows(0).Item("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsTempDsRecStat.Tables(0).Rows(0).Item("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsTempDsRecStat.Tables(0).Rows(0).Item("LstModDt"))
                        End If




                        StrLclRet(0) = "-1"
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                    Else
                        StrLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        StrLclRet(1) = strerrmsg

                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                    FnFetchFrmDB = StrLclRet
                    Exit Function

                End If

            End If
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function


    Public Function FnDeleteFrmDB(ByVal strXml As String) As String()
        Try


        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String) As String
        Try


        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Reads IsParent from row 0 of the first parsed table and sets evTASKNAME to one of two task
    ''' names. Returns the shared StrRet array with status "-1" and the re-serialized XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String)

        objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

        If ds.Tables(0).Rows(0)("IsParent") = True Then

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevel D")

        Else
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTASKNAME", "TopLevelEn")
        End If


        StrRet(0) = "-1"
        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
        Return StrRet
    End Function

    ''' <summary>
    ''' Passed to objBL before each validation check in FnSetToDB and FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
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
    ''' An empty string, or the default Nothing, which compares equal to "", turns off the
    ''' parent-menu handling in FnSetToDB.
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
    ''' Stored as the XML of the pending entry when FnSetToDB files that entry under the parent
    ''' menu.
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
    ''' Must be set before FnInitPage, FnSetToDB, FnFetchFrmDB or FnCallFrmUIEvent, because each
    ''' parses its XML with this schema; the save and fetch paths also pass it on to objBL and
    ''' objdal.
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
    ''' Adds a string column named ItmName to the first table and sets it in row 0 from ItmVal,
    ''' changing DSet in place. The table needs a row 0, and ItmName must be new to that table,
    ''' since Columns.Add raises DuplicateNameException for an existing name.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
