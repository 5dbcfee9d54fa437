' Serves one screen's server side. FnInitPage, FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB and
' FnCallFrmUIEvent parse the incoming screen XML into the class-level dataset dsRtn and the event
' collection ColnEntVar, open a connection keyed by strUnqID, act on the operation tag or the
' control name, and return a two-slot array of status and rebuilt screen XML. FnAssgnEvToStr runs
' first in each of them, because it sets the connection string, user, language, operation tag and
' strUnqID that every later call reads. Writes share one read-committed transaction per call, and
' FnTaskGroup fills TBLOMTASK with per-control display flags.
Imports WELNONOFRW

Namespace OM_CustInfo

Public Class OM_PerBenefit

    ''' <summary>
    ''' Framework and data-layer helpers are created once per instance and shared by all methods.
    ''' objuna and objUnAuth are two instances of TTUnAuthorized, and objTDll and objTTDepr are two
    ''' instances of StrManip; the methods below call both members of each pair.
    ''' </summary>
    Dim objUnAuth As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBbkConfig As New FRW.CBS_Config.CBS_Config
    Dim objBL As New BL_CustInfo.clsBL_CustomerMaster
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objdal As New DAL_CustInfo.clsDAL_PerBenefit
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    Dim objTTDepr As New FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' Every connection open, begin, commit, rollback and close in this class goes through this
    ''' object, with strUnqID as the key. This is why strUnqID must be set by FnAssgnEvToStr before
    ''' any of those calls.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' The sequence generator is shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objadd As New DAL_Address

    'Variables of Entire Class is declared here
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj As New DataSet
    Dim dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Dim DRW, dradd As DataRow
    ''' <summary>
    ''' Each array is declared with upper bound 2, so it has three slots. The methods use slot 0 for
    ''' a status code ("-1" for success, "0" or "1" otherwise) and slot 1 for XML or message text.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti, IntVald As Integer

    ''' <summary>
    ''' strPKID holds HDU_PK_ID from TBLCONTROLDEF, the key used for draft and history lookups.
    ''' strerrmsg collects messages through FuncAppendMessage and is handed to FuncSetXMLString, so
    ''' the messages travel back inside the returned XML.
    ''' </summary>
    Dim strPKID, strerrmsg, strerrmsg1, SelectedItems As String
    ''' <summary>
    ''' tranmode1 and tranmode2 receive the Boolean results of FuncCreateConnection and
    ''' FuncBeginTransaction.
    ''' </summary>
    Dim tranmode1, tranmode2 As Boolean
    'Other variables
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' FnAssgnEvToStr sets strUnqID, strconn and strOPRTN. StrCommitFld is the commit flag of
    ''' FnSetToDB and FnDeleteFrmDB: "-1" while every step has succeeded, and "0" after a failing
    ''' step.
    ''' </summary>
    Dim strUnqID, strTblName, StrCommitFld, strPrdId, strScrID, strconn, strOPRTN, mode As String
    Dim StrChrgId, stradd, StrtblNm, StrFldNm, strMsgID, StrMsgParam As String
    Dim strapprove As String
    ''' <summary>
    ''' strScrMnVal is the screen key "BranchID|EmpNo"; for example, BranchID "01" and EmpNo "E5"
    ''' give "01|E5". It identifies the record in the unauthorized-queue and draft calls. StrOprBrId
    ''' is taken from evBrId, but FnSetToDB and FnDeleteFrmDB replace it with "1".
    ''' </summary>
    Dim StrMnuId, strScrMnVal, strCusId, StrBrId, StrOprBrId, StrDispFld As String
    Dim strlang, strCrtdBy, strCrtdDtTime As String
    ''' <summary>
    ''' strtxnflag is "Y" while FnSetToDB holds an open transaction; the Finally block there rolls
    ''' back when it is still "Y".
    ''' </summary>
    Dim strscreenxml, strtxnflag, strchecksum As String
    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString call, and _ScrXmlCaption is used to look
    ''' up field captions for validation messages. Both are assigned only through the ScrXmlSchema
    ''' and ScrXmlCaption property setters.
    ''' </summary>
    Dim _ParentScrId, _ParentMnuId, _ParentXML, strScrChangXML, _ScrXmlCaption, _ScrXmlSchema As String

    ''' <summary>
    ''' Builds the opening screen. It parses the XML, puts the evBrId and strCusId event values into
    ''' the first SAM_tPreBenefitMst row so the screen opens with branch and employee filled in, and
    ''' returns "-1" with the rebuilt XML. FnAssgnEvToStr parses into the local objds, and the
    ''' second parse fills the shared dsRtn that is sent back.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim objds As New DataSet
            Dim strRetLcl(2) As String
            objds.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, objds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Rows(0) must exist. If the XML carries no SAM_tPreBenefitMst row, the indexer
            ' throws, and the Catch rethrows the exception to the caller.
            dsRtn.Tables("SAM_tPreBenefitMst").Rows(0).Item("BranchId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsRtn.Tables("SAM_tPreBenefitMst").Rows(0).Item("EmpNo") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "strCusId")
            ' The connection is opened and closed again here, with no data call in between.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            ' "-1" is this class's success status; FnInitPage has no failure path other than an
            ' exception.
            strRetLcl(0) = "-1"
            strRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRetLcl
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The backing field is returned as set and is not read anywhere else in this class.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' FnSetToDB and FnDeleteFrmDB overwrite the backing field from evScrId, so a value set through
    ''' this property is replaced during those calls.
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
    ''' The value is stored as set and is not read anywhere else in this class.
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
    ''' Parses the XML into DS and the field ColnEntVar, then copies the event values into class
    ''' fields that the other methods use. The Coln parameter is not used; the method reads and
    ''' writes the field ColnEntVar directly. Every public entry point calls this method before it
    ''' touches the database, because strconn and strUnqID are set only here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            ' The event values read below come from ColnEntVar as this parse leaves it.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr()
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The connection key is user, menu and timestamp joined, with all spaces removed. For
            ' example, evUsrId "U1", evMnuId "M2" and evDateTime "T 3" give "U1M2T3". Two calls
            ' with the same three values therefore use the same key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen according to strOPRTN. NC and GC queue the record and insert the master
    ''' row. MC re-queues it and updates the master row. NF and GF insert or update a draft. A runs
    ''' the master perform and clears the queue. R rejects the queued record. Each path appends a
    ''' message to strerrmsg and returns status plus XML. AllowOverride is passed on only in the R
    ''' path.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim dsLcl, dsTemp, ds2, ds3 As New DataSet
            Dim strcusid As String
            Dim strBasicId As String
            Dim strAcnt As String
            Dim strbusnsdate As String
            Dim strchecksum As String
            Dim strUsrID As String
            Dim strMstXml As String
            Dim strPfid As String
            Dim StrInsFlg As String
            Dim strModXml As String
            Dim strApprXml As String
            Dim RetRej() As String
            ' Setting of the Commit Flag Variable as -1 
            strchecksum = "0"
            StrCommitFld = "-1"

            ' Assign Event Values to the String which arrive from calling Classes

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Assigning values to the variables
            StrBrId = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchID")
            strcusid = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")

            strBasicId = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("PerBenefitId")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' The screen id from the event values becomes the parent menu id for the queue calls,
            ' replacing any value set through ParentMnuId.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strScrMnVal = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchID") + "|" + dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")
            strTblName = dsRtn.Tables(0).TableName
            strbusnsdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' strAcnt has the same "BranchID|EmpNo" form as strScrMnVal and is passed to the queue
            ' inserts as the account value.
            strAcnt = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchID") + "|" + dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The operating branch is forced to "1" here, overriding the evBrId value from
            ' FnAssgnEvToStr. The queue calls below use this value.
            StrOprBrId = "1"

            ' The connection opened here is closed in the Finally block on every exit from this
            ' method.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            'REJECT, Approve, Modify Check
            'The Operations for New and General Are Here
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Setting strtxnflag to "Y" right after the transaction begins means an exception
                ' thrown before the explicit commit or rollback still leads to a rollback in
                ' Finally.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"

                ' strXml is replaced with ds serialized back to XML; ds was filled from the same
                ' input by FnAssgnEvToStr. This text is what the queue stores.
                strXml = objTDll.FnDSToXML(ds) ' First part of XML from UI
                ' When a parent screen id exists, the record is queued under it, but only if
                ' FnFetchFrmUnAuth returns "0". A failing insert sets StrCommitFld to "0". Any
                ' other fetch result queues nothing and leaves StrCommitFld at "-1".
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strAcnt, strUsrID, strbusnsdate, strXml)
                        If Ret(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If
                End If
                strScrMnVal = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchID") + "|" + dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")
                strMstXml = objTDll.FnDSToXML(dsRtn)
                ' The master row is written from the whole dsRtn XML, in the transaction of the
                ' queue entry above. Both results decide between commit and rollback.
                strLclRet = objdal.FnInsPerBenefitMst(strUnqID, strcusid, StrBrId, strBasicId, strMstXml)
                ' The commit needs both results. For example, a master insert returning "-1"
                ' together with a failed queue insert (StrCommitFld "0") leads to status "0", a
                ' failure message and a rollback.
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    'This is an success message while updating the record
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    'This is an failure message while updating the record
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Clearing the flag before returning stops the Finally block from issuing a second
                ' rollback after the explicit commit or rollback.
                strtxnflag = "N"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                ' In this path the modified screen, serialized from dsRtn, is both queued and
                ' written to the master row in one transaction. StrInsFlg is not initialized, so
                ' it counts as not "0" unless a queue insert fails.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                ' The business-logic object receives the screen schema and caption before the
                ' update.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strModXml = objTDll.FnDSToXML(dsRtn)
                strPfid = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("PerBenefitId")
                ' With a parent screen id, the queue entries under this menu are deleted first. If
                ' the parent fetch returns "0", the record is inserted under the parent, and after
                ' a successful insert also under this menu. If the parent fetch returns anything
                ' else, the record is inserted under this menu only. A failing insert sets
                ' StrInsFlg to "0".
                If _ParentMnuId <> "" Then
                    'delete record
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    'update record
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strAcnt, strCrtdBy, strbusnsdate, strModXml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strAcnt, strCrtdBy, strbusnsdate, strModXml)
                            If strLclRet(0) <> "-1" Then
                                StrInsFlg = "0"
                            End If
                        Else
                            StrInsFlg = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strAcnt, strCrtdBy, strbusnsdate, strModXml)
                        If strLclRet(0) <> "-1" Then
                            StrInsFlg = "0"
                        End If
                    End If
                Else
                    ' Without a parent screen id, the record is queued only under this menu.
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strAcnt, strCrtdBy, strbusnsdate, strModXml)
                    If strLclRet(0) <> "-1" Then
                        StrInsFlg = "0"
                    End If
                End If
                ' The master update uses the same dsRtn XML that was queued above.
                strLclRet = objdal.FnUpdatePRBFMst(strUnqID, strcusid, StrBrId, strPfid, strModXml)
                ' StrInsFlg is compared with <> "0", and an unassigned string compares as empty,
                ' so it passes when no insert failed. For example, an update returning "-1" and no
                ' failed insert commit with P001; a failed insert rolls back with E001.
                If strLclRet(0) = "-1" And StrInsFlg <> "0" Then
                    StrRet(0) = "-1"
                    'This is an success message while updating the record
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    'This is an failure message while updating the record
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "NF" Then
                ' Draft save for a new screen. The whole dsRtn XML is stored as a draft under menu
                ' and screen key, with the creator and timestamp from the event values. This path
                ' does not return early; it falls through to the common return after the If chain.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                ' The status and message are chosen first, then the same flag decides between
                ' commit and rollback. Both checks read StrCommitFld, so they cannot disagree.
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            ElseIf strOPRTN = "GF" Then
                ' Draft update. The draft row is located by strPKID (HDU_PK_ID), and its content
                ' is replaced with ds serialized to XML.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(ds)
                strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If

            ElseIf strOPRTN = "A" Then
                ' Approval path. Queue entries for this menu and screen key are deleted, then
                ' FnPerformMst runs for branch and employee. No transaction is begun here, and the
                ' path returns status "-1" with P003 after these two calls.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang) ' For Unauthorized Delete
                strApprXml = objTDll.FnDSToXML(dsRtn) ' For Second Part Of Screen XML tag
                strLclRet = objdal.FnPerformMst(strUnqID, StrBrId, strcusid)
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then
                ' Reject path. FnReject runs first on the queue entries. The customer update runs
                ' only when FnReject returns "-1", and its result sets StrCommitFld.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                'First movement the UnAuthRecs to temptable
                RetRej = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                If RetRej(0) = "-1" Then
                    Dim RejFlg As String
                    Dim strApprQuery As String
                    RejFlg = "R" ' To show the script type is Reject
                    strApprQuery = "N" ' To show the result type as Entity

                    ' The incoming XML and AllowOverride go to the data layer together with the
                    ' reject flag "R", the result type "N" and the operation tag.
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, strXml, AllowOverride, RejFlg, strApprQuery, strOPRTN)

                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                End If
                ' The final commit or rollback follows StrCommitFld, which any step in this path
                ' may have set to "0".
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            End If

            ' NF, GF and R end here, as does any tag that matched none of the branches above; such
            ' a tag does no database work.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' A transaction left open by an exception is rolled back here. Paths that finished
            ' normally have already reset strtxnflag to "N".
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    'This Procedure Checks the Child Approval
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        ' Checks child approval for the share account in ds and reports problems through the ByRef
        ' strLclRet array. It reads BrID from CUS_tCusMst and PrdID and AcctID from
        ' CUS_tShrAcctMst, which also overwrites the fields StrBrId and strPrdId. A "0" already in
        ' strLclRet(0) carries its message in strLclRet(1) into strerrmsg before new messages are
        ' added.
        Try
            Dim dstemp As DataSet
            Dim cntr, intLoop As Integer
            Dim strbusnsDt, strAcctID As String
            Dim strChldRet(2) As String

            strbusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            strChldRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strbusnsDt)

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            Dim strMsgParam As String
            dstemp = New DataSet
            ' A "0" from the child check brings an XML list of ERRORNO and VALUE rows. Each row
            ' adds one localized error message. For example, two rows append two messages, and
            ' strLclRet ends with "0" and the combined text.
            If strChldRet(0) = "0" Then
                dstemp = objTDll.FnXMLToDS(strChldRet(1), "")
                ' cntr is the last row index, so an empty list runs the loop zero times and leaves
                ' strLclRet as it came in.
                cntr = dstemp.Tables(0).Rows.Count - 1
                For intLoop = 0 To cntr
                    strLclRet(0) = strChldRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dstemp.Tables(0).Rows(intLoop)("ERRORNO"), strlang, "MSG")
                    ' The resource text for the error number is combined with the row's VALUE
                    ' before it is appended.
                    strMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dstemp.Tables(0).Rows(intLoop)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dstemp.Tables(0).Rows(intLoop)("ERRORNO"), "ERROR", strMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    'FUNCTION TO HOLD BIZLOGIC TO FETCH INFO FROM DB

    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Loads data for the screen according to strOPRTN. M and V load two grids and the main
        ' record check. N assigns a new benefit id and the old basic. G restores a draft, U
        ' restores a queued entry, and H loads a history record with its child tables. M and V
        ' return XML built from ds; every other path returns XML built from dsRtn.
        Try
            Dim strBasic As String
            Dim strBasicId As String
            Dim strConstType As String
            Dim dsGrd1 As DataSet
            Dim dsGrd2 As DataSet
            Dim zStrRetLcl() As String
            Dim strUnAuthPK As String
            Dim strUnAuthRet() As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            'Assigning values to the variables
            strBasic = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("OldBasic")
            StrBrId = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchId")
            strCusId = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchId") + "|" + dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' View and modify. The benefit-detail and training grids are fetched for employee and
            ' benefit id, and each is serialized into a TBLCONTROL grid column of ds. The
            ' ScrXmlSchema and ScrXmlCaption assignments are repeated with the same values.
            If strOPRTN = "M" Or strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strBasicId = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("PerBenefitId")
                strLclRet = objdal.FnSelPRBenefitDetl(strUnqID, strCusId, strBasicId)
                If strLclRet(0) = "-1" Then
                    Dim dsgridDet As New DataSet
                    Dim dsGrd As New DataSet
                    dsGrd2 = New DataSet
                    Dim tempRowgrd As DataRow
                    ' Slot 1 of the data-layer result holds the grid rows as XML, parsed here into
                    ' a dataset.
                    dsGrd2 = objTDll.FnXMLToDS(strLclRet(1), "")
                    Dim tempgrd As New DataTable("TBLCONTROL")
                    tempgrd = New DataTable
                    tempgrd.Columns.Add("NotableContriGrd_GrdXml", System.Type.GetType("System.String"))
                    tempRowgrd = tempgrd.NewRow()
                    tempgrd.Rows.Add(tempRowgrd)
                    Dim dstnotable As DataTable
                    Dim dsnotables As DataSet
                    dstnotable = New DataTable
                    dsnotables = New DataSet
                    ' The first table is copied, because a DataTable can belong to one DataSet
                    ' only. The copy is renamed ITEMDET before FnXMLInAttrFrmt turns it into the
                    ' grid XML.
                    dstnotable = dsGrd2.Tables(0).Copy()
                    dsnotables.Tables.Add(dstnotable)
                    dsnotables.Tables(0).TableName = "ITEMDET"
                    dsnotables.DataSetName = "NewDataSet"
                    tempgrd.Rows(0)("NotableContriGrd_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnotables)
                    ' ds must already contain a TBLCONTROL row with a NotableContriGrd_GrdXml
                    ' column; that cell is what the screen receives. tempgrd, holding the same
                    ' text, is added to ds as an extra table.
                    ds.Tables("TBLCONTROL").Rows(0)("NotableContriGrd_GrdXml") = (objTDll.FnXMLInAttrFrmt(dsnotables))
                    ds.Tables.Add(tempgrd)
                End If
                strLclRet = objdal.FnSelTrainingDetl(strUnqID, strCusId, strBasicId)
                If strLclRet(0) = "-1" Then
                    dsGrd1 = New DataSet
                    dsGrd1 = objTDll.FnXMLToDS(strLclRet(1), "")
                    Dim tempdataGrds As New DataTable("TBLCONTROL")
                    Dim tempdgRowgrd As DataRow
                    tempdataGrds = New DataTable
                    tempdataGrds.Columns.Add("TrainingGrd_GrdXml", System.Type.GetType("System.String"))
                    tempdgRowgrd = tempdataGrds.NewRow()
                    tempdataGrds.Rows.Add(tempdgRowgrd)
                    Dim gridDet As DataTable
                    Dim dsData As DataSet
                    gridDet = New DataTable
                    dsData = New DataSet
                    gridDet = dsGrd1.Tables(0).Copy()
                    dsData.Tables.Add(gridDet)
                    dsData.Tables(0).TableName = "ITEMDET"
                    dsData.DataSetName = "NewDataSet"
                    ' The training grid goes into the TrainingGrd_GrdXml cell of the same
                    ' TBLCONTROL row.
                    ds.Tables("TBLCONTROL").Rows(0)("TrainingGrd_GrdXml") = (objTDll.FnXMLInAttrFrmt(dsData))

                End If
                strLclRet = objdal.FnSelmain(strUnqID, strCusId, strBasicId)
                ' When FnSelmain returns "0", V017 is appended and status "1" is returned; any
                ' other result returns "-1". Both return ds, so the grids loaded above go back
                ' either way.
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
            ElseIf strOPRTN = "N" Then
                ' New record. The benefit id is "PFID" followed by the next "PFID" sequence value,
                ' with an empty branch; for example, a next value of "12" gives "PFID12". OldBasic
                ' is then copied from the employee's basic data when FnFetchBasic returns "-1".
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                Dim strTblName As String
                strTblName = "PFID"
                dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("PerBenefitId") = strTblName + FnGetAutoNum(strUnqID, "PFID", "")
                strLclRet = objdal.FnFetchBasic(strUnqID, strCusId)
                If strLclRet(0) = "-1" Then
                    Dim dsgridDet As New DataSet
                    Dim dsGrd As New DataSet
                    Dim ds3 As New DataSet
                    ds3 = objTDll.FnXMLToDS(strLclRet(1), "")
                    Dim dsBasic As New DataSet
                    Dim str As New FRW.TTDeveloper.StrManip
                    dsBasic = str.FnXMLToDS(strLclRet(1), "")
                    dsBasic.Tables(0).TableName = "ITEMDET"
                    dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("OldBasic") = dsBasic.Tables(0).Rows(0)("OldBasic")
                End If
                StrRet(0) = "-1"

            ElseIf strOPRTN = "G" Then
                ' The draft fetch returns XML whose first table's first cell holds the saved
                ' screen XML. It is parsed a second time to rebuild the screen, and dsRtn is
                ' replaced by a copy of it.
                strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsRtn = dsdraft.Copy()
                    ' The draft's own key is written back so a later GF save updates the same
                    ' draft.
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    ' ConstypeHdn holds the stored constitution type. "Individual" maps to "I" and
                    ' anything else to "O", which picks the control layout in Fntask.
                    If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                        strConstType = "I"
                    Else
                        strConstType = "O"
                    End If
                    ' FntaskMember recreates TBLOMTASK, so it runs before Fntask, which appends to
                    ' that table. When CustomerType is neither "Member" nor "Non Member",
                    ' FntaskMember is skipped and Fntask appends to the TBLOMTASK that dsRtn
                    ' already carries.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, strOPRTN, strConstType) 'after Ctrl_load
                    StrRet(0) = "-1"

                End If
            ElseIf strOPRTN = "U" Then
                ' The queued entry is fetched by HDU_PK_ID. Its first cell holds the screen XML,
                ' which replaces dsRtn completely. If the fetch does not return "-1", V017 is
                ' appended and the status is "0".
                strUnAuthPK = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strUnAuthRet = objUnAuth.FnGETUnAuth(strUnqID, strUnAuthPK)
                If strUnAuthRet(0) = "-1" Then
                    dsRtn = objTTDepr.FnXMLToDS(strUnAuthRet(1), "")
                    dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0).Item(0), "")
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                    StrRet(0) = "0"
                End If

            ElseIf strOPRTN = "H" Then
                'retriving data from database from Table
                DsSel = objdal.FuncSAM_sSelCust_H(strUnqID, strPKID)
                ' History view. The record fetched by strPKID is used only when its first table is
                ' CUS_tCusMst. The customer and share-account tables are then replaced, the
                ' dependents, submitted-id and address grids are rebuilt, charges are replaced
                ' when present, and the control flags are set read-only through the "H" tag.
                If DsSel.Tables(0).TableName = "CUS_tCusMst" Then
                    Dim dsGrdDet1 As New DataSet
                    Dim dsgrdDet As New DataSet
                    Dim dstcusmst As DataTable
                    dstcusmst = DsSel.Tables(0).Copy
                    ' Remove followed by Add swaps in a copy of the fetched table under the same
                    ' name. Remove throws if dsRtn has no such table, so the incoming screen XML
                    ' must carry CUS_tCusMst and CUS_tShrAcctMst.
                    dsRtn.Tables.Remove(("CUS_tCusMst"))
                    dsRtn.Tables.Add(dstcusmst)

                    dstcusmst = DsSel.Tables("CUS_tShrAcctMst").Copy
                    dsRtn.Tables.Remove(("CUS_tShrAcctMst"))
                    dsRtn.Tables.Add(dstcusmst)

                    ' The dependents grid is optional. When present, it is serialized as ITEMDET
                    ' into Detail_GrdXml of the CUS_tGeneral row.
                    If DsSel.Tables.Contains("CUS_tDependentDetl") = True Then
                        Dim dstgrd As DataTable
                        dstgrd = DsSel.Tables("CUS_tDependentDetl").Copy()
                        dsGrdDet1.Tables.Add(dstgrd)
                        dsGrdDet1.Tables(0).TableName = "ITEMDET"
                        dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = (objTDll.FnXMLInAttrFrmt(dsGrdDet1))

                    End If
                    Dim dsTemp1 As DataTable
                    dss = New DataSet
                    ' Unlike the dependents table, CUS_tMemSubmittedId is read without a Contains
                    ' check, so the fetched data must include it.
                    dsTemp1 = DsSel.Tables("CUS_tMemSubmittedId").Copy()
                    dss.Tables.Add(dsTemp1)
                    dss.Tables(0).TableName = "ITEMDET"
                    dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                    Dim dsGuar As New DataSet
                    ' Addresses are fetched by the customer's CusID with purpose "CUS". They fill
                    ' the ADDRESS cell only when the fetch returns "-1".
                    zStrRetLcl = objadd.FuncFetchAddDetail(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID"), "CUS", "")
                    If zStrRetLcl(0) = "-1" Then
                        dsGuar = New DataSet
                        dsGuar = objTDll.FnXMLToDS(zStrRetLcl(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = (objTDll.FnXMLInAttrFrmt(dsGuar))
                    End If
                    ' Charges replace the screen's table only when the fetched table exists and
                    ' has at least one row; otherwise the incoming charges stay.
                    If DsSel.Tables.Contains("CUS_tAcctCharges") = True Then
                        If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                            Dim dsnew22 As DataTable
                            dsnew22 = DsSel.Tables("CUS_tAcctCharges").Copy()
                            dsRtn.Tables.Remove(("CUS_tAcctCharges"))
                            dsRtn.Tables.Add(dsnew22)
                        End If
                    End If
                    Dim dsCust As New DataSet
                    ' The constitution lookup returns its XML text directly, which is parsed to
                    ' decide between "I" and "O" by ConstType.
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode"))
                    dsCust = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsCust.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConstType = "I"
                    Else
                        strConstType = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        ' Only the Member call passes strOPRTN, which FntaskMember turns into
                        ' ReadOnly for "H". The Non Member layout does not read the mode.
                        FntaskMember(dsRtn, "Mem", strOPRTN)
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, strOPRTN, strConstType) 'after Ctrl_load '
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, mode, StrOprBrId, "Y", "N")
                    Dim DsRecStatus As New DataSet
                    ' When the record status fetch returns "-1", its SendToEdit, LstModBy and
                    ' LstModDt values are copied into the event collection, so they travel back in
                    ' the XML built from ColnEntVar.
                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                    If StrRetLcl(0) = "-1" Then
                        DsRecStatus = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRecStatus.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRecStatus.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRecStatus.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrRet(0) = "-1"


                End If
            End If

            ' Every path that reaches here, which is all paths except M and V, marks the event
            ' task as ChkLstBoxLoad before the XML is rebuilt.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        Finally
            ' The connection is closed on every exit, including the early returns of the M and V
            ' path.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Deletes the master record for branch and employee inside a transaction and, depending on the
    ''' result, clears the queue entries. FnAssgnEvToStr runs twice and FuncCreateConnection three
    ''' times with the same key before and after the transaction begins.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            'Setting of the Commit Flag Variable as -1 for the Initial Value
            'assigning values from xml tag to the varibales
            Dim blnTrans As Boolean
            Dim strPfid As String
            Dim dsdle, dsTmp, dsdeld, dsDataDelete As New DataSet
            Dim strcusid, strAcnt, strbusnsdate, strchecksum, strUsrID As String

            strchecksum = "0"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            StrBrId = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchID")
            strcusid = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")
            strPfid = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("PerBenefitId")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strScrMnVal = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchID") + "|" + dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")

            strTblName = dsRtn.Tables(0).TableName
            strbusnsdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strAcnt = dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("BranchID") + "|" + dsRtn.Tables("SAM_tPreBenefitMst").Rows(0)("EmpNo")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The operating branch is forced to "1", as in FnSetToDB.
            StrOprBrId = "1"
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            blnTrans = True
            objtxn.FuncCreateConnection(strUnqID, strconn)
            ' A "-1" from FnPerformMst_Del leads to a rollback with E001. Any other value deletes
            ' the queue entries for this menu and screen key and commits with P002.
            strLclRet = objdal.FnPerformMst_Del(strUnqID, StrBrId, strcusid)
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            ' The status is in slot 0, and the rebuilt XML carrying the message is in slot 1.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Paramlist As New Collection
            Dim Parameters As New Collection
            Dim DsPrdMem As New DataSet
            ' ds is the shared field filled by FnAssgnEvToStr from strxml; the LCharge branch
            ' reads it.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                Paramlist.Add("@P_PrdID")
                Parameters.Add(strPrdId)
            End If
            ' The list component is initialized before the list call.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Parameters, Paramlist)
            Return objTDll.FnDSToXML(DsObj)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a control event from the screen. TXTConstCode looks up the constitution and
    ''' relayouts the controls, CBOCustomerType relayouts them, and TXTPrdID validates the product
    ''' and loads its repatriation flag, share type and charge ids. The result comes back in the
    ''' shared strLclRet array: "-1" unless a lookup failed, and slot 1 holds the rebuilt XML.
    ''' </summary>
    Public Function FnCallFrmUIEvent(xmlstr As String, ctrlname As String, Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim dscust As DataSet
            Dim strRetLcl(2) As String
            Dim strConstType As String
            Dim DRW As DataRow
            dscust = New DataSet
            ' strLclRet is a field, so its status slot is reset to "-1" here; otherwise a value
            ' from an earlier call would remain.
            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These reads need CUS_tCusMst and CUS_tShrAcctMst rows in the screen XML for every
            ' control name, not only for the ones that use them.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
            Dim strConstCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strConstCode)
                ' An empty lookup result counts as not found. The code then appends V002 with the
                ' ConstCode field caption, and the status becomes "0".
                If strLclRet(1) = "" Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    dscust = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dscust.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConstType = "I"
                    Else
                        strConstType = "O"
                    End If
                    ' The raw ConstType is kept in ConstypeHdn so later events and draft loads can
                    ' derive "I" or "O" again without a lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dscust.Tables(0).Rows(0).Item("ConstType")
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", strConstType)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim str1 As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", str1, "") 'Help XML ?
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If
            End If

            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                ' The customer-type change relayouts the personal controls with the default mode
                ' and the individual layout "I".
                Fntask(dsRtn, , "I")
            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    Dim dscha As New DataSet
                    dscha = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                    If dscha.Tables.Count > 0 Then
                        ' WhetherRepatriate is set before FntaskMember runs, because FntaskMember
                        ' reads it to show or hide the repatriation controls.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dscha.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dscha.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , strConstType) 'after Ctrl_load 
                    End If

                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' Slot 0 is compared with the number -1, so the string is converted to a
                    ' number first; a non-numeric value would throw.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""

                        ' Appends each ChargeID to the first CUS_tAcctCharges row with "|" between
                        ' values. For example, IDs "C1", "C2" and "C3" on a cell holding "" give
                        ' "C1|C2|C3". The cell is cleared first, so IDs already in it are replaced.
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            ' The last row is appended without a trailing "|". The Rows.Count = 1
                            ' test covers the single-row case, where that row is also the last.
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DRW("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DRW("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    ' The status is reset to "-1" after a valid product, whatever the charge
                    ' lookup returned.
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    Dim str1 As String = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", str1, "") 'Help XML ?
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' Slot 1 is overwritten with the rebuilt XML, so a validation message set above
            ' reaches the caller inside that XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends TBLOMTASK rows for the personal and dependent controls. Mode "U" or "H" becomes
    ''' ReadOnly, and "AM" first adds editable rows for ConstCode and PrdID. Each control gets
    ''' enable, visible, readonly and rowhide flags, with "I" giving an individual layout and any
    ''' other value hiding the rows. ds is passed ByVal, but a DataSet is a reference, so the rows
    ''' land in the caller's dataset.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            '• Y – Indicates ENABLED for Entry or Updation
            '• N – Indicates DISABLED
            Dim blnGrdReadonly As Boolean = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If
            ' In editable mode, "I" makes the controls enabled, visible and writable (y, y, n),
            ' while other constitution types disable and hide them and hide their rows (n, n, n,
            ' y).
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)
                End If
            Else
                ' In read-only mode, "I" keeps the controls visible but disabled and read-only (n,
                ' y, y), while other types hide them and their rows as well (n, n, y, y).
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)

                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                End If

            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates TBLOMTASK with one blank row and seven text columns, then adds rows for the
    ''' membership controls. "Mem" shows them, read-only when strmode is "U" or "H", and shows the
    ''' repatriation controls only when WhetherRepatriate is "Yes". "NonMem" hides them all. Any
    ''' other strCusType leaves the table with just the blank row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            '• Y – Indicates ENABLED for Entry or Updation
            '• N – Indicates DISABLED

            Dim blnGrdReadonly As Boolean = False
            Dim dtCol As System.Data.DataColumnCollection
            Dim dtRow As DataRow

            ' Remove throws when ds has no TBLOMTASK table, so callers must pass a dataset that
            ' already carries it. Removing and re-adding discards every earlier control row.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The blank row added before the columns stays first in the table. FnTaskGroup with
            ' IsNewDataRow True appends after it, so control rows start at index 1.
            dtRow = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dtRow)
            dtCol = ds.Tables("TBLOMTASK").Columns
            With dtCol
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            Dim strMode2 As String
            strMode2 = ""
            If strCusType = "Mem" Then
                strMode2 = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strMode2 = "HideMemDet"
            Else
                strMode2 = ""
            End If

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If


            If strMode2 = "ShowMemDet" Then
                If strmode = "ReadOnly" Then

                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' For example, a member record with WhetherRepatriate "Yes" in ReadOnly mode
                    ' shows TXTPlaceOfLanding disabled but visible (n, y). Any other value hides
                    ' that control and its row (n, n, n, y).
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                    End If
                Else
                    ' In editable mode the same controls are enabled. LBLAcctID and
                    ' CBOWhetherRepatriate stay read-only, because their third flag is "y".
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                    End If
                End If
            ElseIf strMode2 = "HideMemDet" Then
                ' The non-member layout ignores strmode: every membership control is enabled but
                ' invisible, with its row hidden.
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' The stored schema is passed to FuncGetXMLString in every parse and to objBL before its data
    ''' calls.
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
    ''' The stored caption XML supplies field captions for the V002 validation messages in
    ''' FnCallFrmUIEvent.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    'This function is to generate seq no for Acct Id
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        ' Returns the next sequence value for Purpose. When the current value is empty, the
        ' sequence is first initialized with the fixed properties below, and the next value is
        ' taken with prefix and suffix. Otherwise it is taken with strlocation. Both paths return
        ' the Value column of the first row of the XML result.
        Try

            Dim CurrentSeqValnew As String
            Dim tempstr As String
            With objseq
                CurrentSeqValnew = .GetCurrentValue(strUnqID, Purpose, "")

                If CurrentSeqValnew = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    tempstr = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")

                    Return objTDll.FnXMLToDS(tempstr, "").Tables(0).Rows(0).Item("Value")
                Else
                    tempstr = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(tempstr, "").Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow True it appends a row;
    ''' otherwise it overwrites the last row. For example, a table with only the blank row from
    ''' FntaskMember gives intRowNo 1 with IsNewDataRow True, so a row is added and written. With
    ''' False it writes row 0, and an empty table gives index -1 and throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        'This Function is used Set the Properties of the Specifed Control. If "dsTask" Does not have record(s) or The New Record is to be used any way "IsNewDataRow" has to be set to [True]
        Try
            Dim intRowNo As Integer
            Dim dtr As DataRow
            intRowNo = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                intRowNo = intRowNo + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowNo Then
                    dtr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dtr)
                End If
            End If
            With dsTask.Tables("TBLOMTASK").Rows(intRowNo)
                .Item("CTLID") = CtlID
                ' Not binds more loosely than =, so this tests whether the Char differs from its
                ' default. An omitted flag becomes "". A string such as "y" passed for a Char
                ' keeps its first character.
                If Not yRnEnable = Nothing Then
                    .Item("ENABLE") = yRnEnable
                Else
                    .Item("ENABLE") = ""
                End If
                If Not yRnVisible = Nothing Then
                    .Item("VISIBLE") = yRnVisible
                Else
                    .Item("VISIBLE") = ""
                End If
                If Not yRnReadOnly = Nothing Then
                    .Item("READONLY") = yRnReadOnly
                Else
                    .Item("READONLY") = ""
                End If
                If Not yRnRowHide = Nothing Then
                    .Item("ROWHIDE") = yRnRowHide
                Else
                    .Item("ROWHIDE") = ""
                End If
                If Not yRnClearCtl = Nothing Then
                    .Item("CLEARCTL") = yRnClearCtl
                Else
                    .Item("CLEARCTL") = ""
                End If
                ' An empty FocusToCtlID equals Nothing in a Visual Basic string comparison, so
                ' both an empty and an omitted value store "".
                If Not FocusToCtlID = Nothing Then
                    .Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    .Item("FOCUSTOCTRL") = ""
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    'FUNCTION TO AUTOGENERATE PRIMARY KEY
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Takes the next sequence value, then passes it back through SetNextValue. When that
        ' result's Changed is not "0", its Value is returned instead. With no table or no rows in
        ' the first result, the function ends without a Return and yields Nothing.
        Dim DsAdd As DataSet
        Dim dspost As DataSet
        Dim strPostNo As String
        Try
            DsAdd = New DataSet
            dspost = New DataSet
            With objseq
                DsAdd = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If DsAdd.Tables.Count > 0 Then
                    If DsAdd.Tables(0).Rows.Count > 0 Then
                        strPostNo = DsAdd.Tables(0).Rows(0).Item("Value")
                        dspost = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strPostNo, strPurpose, "", strBrID), "")
                        If dspost.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strPostNo = dspost.Tables(0).Rows(0).Item("Value")
                        End If
                        Return (strPostNo)
                    End If
                End If
            End With
        Catch
            Throw

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value without calling SetNextValue. FnFetchFrmDB uses it for the
    ''' "PFID" benefit id. It needs at least one table in the result, and with no rows it yields
    ''' Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim DsAdd As DataSet
        Dim dspost As DataSet
        Dim strPostNo As String
        Try
            DsAdd = New DataSet
            dspost = New DataSet
            With objseq
                DsAdd = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If DsAdd.Tables(0).Rows.Count > 0 Then
                    strPostNo = DsAdd.Tables(0).Rows(0).Item("Value")
                    Return (strPostNo)
                End If
            End With
        Catch
            Throw

        Finally
        End Try
    End Function

    'This assigns Address to temp table 
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        ' Adds audit and approval columns to the ITEMDET table of an address XML and returns it in
        ' attribute format. For NC, GC and A, a FnChkApprv result of "0" writes auto-approval
        ' values; any other result leaves the record waiting for approval. MC adds only modifier
        ' columns, and every tag adds CRTDBY and CRTDDT.
        Try
            Dim DsAdd As New DataSet,
            dradd As New DataTable,
            CtrlArray(2) As String

            DsAdd = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                CtrlArray = objuna.FnChkApprv(strUnqID, StrMnuId)
                If CtrlArray(0) = "0" Then
                    FnAssignToDS(DsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "N", "ITEMDET")

                Else
                    ' FnAssignToDS skips empty values, so LSTAPPRVDBY, LSTAPPRVDDT and REJECT get
                    ' their columns here but their cells are left as they were.
                    FnAssignToDS(DsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DsAdd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DsAdd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(DsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAdd, "SUBID", SubID, "ITEMDET")

                'For ModifyChildXml
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(DsAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(DsAdd, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then
                CtrlArray = objuna.FnChkApprv(strUnqID, StrMnuId)
                If CtrlArray(0) = "0" Then
                    FnAssignToDS(DsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' For A with a non-"0" check, approval is still marked "Y", but LSTAPPRVDBY
                    ' and LSTAPPRVDDT are not written.
                    FnAssignToDS(DsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsAdd, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(DsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsAdd, "SUBID", SubID, "ITEMDET")

            End If
            ' These two columns are written whatever the tag, including tags not matched above.
            FnAssignToDS(DsAdd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DsAdd, "CRTDDT", AccessdDt, "ITEMDET")
            Return objTDll.FnXMLInAttrFrmt(DsAdd)
        Catch
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Sets ItmName to ItmVal in every row of the named table, adding the column as String first
    ''' when it is missing. For example, three rows and "APPROVE" = "Y" give three "Y" cells; with
    ''' an empty ItmVal the column is added but no cell changes. TblNumber is a String, so
    ''' Tables(TblNumber) looks the table up by name; callers pass "ITEMDET".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intCol As Integer
        Try
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For intCol = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intCol).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                For intCol = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intCol).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            End If
        Catch
            Throw
        End Try
    End Function

    'This  sub assigns value to dsAdd for one field
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            ' Columns.Add throws when a column with this name already exists, so this helper suits
            ' a column that is new. It writes only row 0, which must exist.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    'Function to set Approval values in ds based on the row no in TblNumber
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        ' Has the same effect as FnAssignToDS: the column is added if missing, and each row is set
        ' unless strItmVal is empty. The column check is a loop comparing ColumnName with =, which
        ' stops at the first match. StrTblNum is also a String, so the table is found by name.
        Dim inti As Integer
        Dim blnclmnExists As Boolean = False
        Try
            'This for loop checks if column name already exists then sets value in rows
            For inti = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(inti).ColumnName = strItmName Then
                    blnclmnExists = True
                    Exit For
                End If
            Next

            If blnclmnExists = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If

            For inti = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(inti).Item(strItmName) = strItmVal.ToString
                End If
            Next

        Catch
            Throw
        Finally
        End Try

    End Function

End Class

End Namespace
