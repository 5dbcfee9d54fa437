' Runs the server side of a pay master screen. It turns screen XML into DataSets, carries out the
' operation named by the evOprtnTag session value, and returns the rebuilt XML with messages
' added. Every public entry point first calls FnAssgnEvToStr, which fills shared fields such as
' the connection string, user, menu, language, operation tag and the strUnqID key. It then opens a
' connection under that key, and write paths wrap their data-access calls in a ReadCommitted
' transaction that is committed or rolled back from StrCommitFld. Results come back as string
' arrays whose element 0 is "-1" on success and whose element 1 is the screen XML built by
' FuncSetXMLString. FnTaskGroup, Fntask and FntaskMember fill a TBLOMTASK table whose rows tell
' the screen how each control should behave. Nearly all state lives in class fields, so one
' instance carries values from one call into the next.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.DateTime
Imports System.Math
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.OM_CustInfo
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN


Namespace OM_CustInfo
Public Class OM_PayMst
    ''' <summary>
    ''' These collaborators are created once per instance and reused by every call. Every objtxn,
    ''' data-access, draft and unauthorized-queue call below receives strUnqID, which ties it to the
    ''' connection opened for that key.
    ''' </summary>
    Private objUnAuth As New TTUnAuthorized, objBbkConfig As New CBS_Config
    Private objBL As New clsBL_CustomerMaster, objdraft As New DAL_Draft
    Private objdal As New clsDAL_PayMst, ObjWELNONO As New clsWELNONO, objTDll As New StrManip
    Private objWELNONOGEN As New clsWELNONOGEN, objXMLMsg As New clsXMLMessage, objtxn As New DAComCon, objseq As New DAComCon_SeqCreator, objuna As New TTUnAuthorized
    Private objadd As New DAL_Address
    ''' <summary>
    ''' Per-call state is shared across methods. FnAssgnEvToStr and each entry point overwrite these
    ''' fields, and helpers such as FnChkChildApproval and FnAssignToDS read or overwrite them as
    ''' well. A value left by one call is still present at the start of the next call unless that
    ''' call assigns it again.
    ''' </summary>
    Private strPKID As String, ds As New DataSet, ColnEntVar() As Collection, StrtblNm As String, StrFldNm As String, StrMsgParam As String, strerrmsg1 As String, strret1 As String, strTxnFlg As String, strlang As String, Strds As String, strdisplayFlds As String
    Private strModes As String, strOPRTN As String, strBrID As String, strPrdID As String, stroldAcctID As String, strCusID As String, strAcctID As String, strScrID As String, HDNROI As String, StrGridVal As String, strUID As String, strMnuID As String, strStatus As String, strScrMVal As String, strKyFlds As String
    Private strLogDt As String, strBusnDt As String, strConn As String, strUnqID As String, strtblName As String, strErrMsg As String, strKeyID As String, strSMValAddrs As String, XMLstr As String
    ''' <summary>
    ''' Three-element result holders with indices 0 to 2. By the convention used throughout, element
    ''' 0 carries a status where "-1" means success, and element 1 carries the returned XML or
    ''' message text.
    ''' </summary>
    Private strPurpose() As String = New String(2) {}, strLclRet() As String = New String(2) {}, strSchRet() As String = New String(2) {}, strTenure() As String = New String(2) {}, strIntDiv() As String = New String(2) {}, strIntDivVal() As String = New String(2) {}, StrRepayTmp() As String = New String(2) {}, strGroupID() As String = New String(2) {}, strChargeID() As String = New String(2) {}, strAccparam() As String = New String(2) {}, strRet() As String = New String(2) {}
    Private _ScrXmlCaption As String, StringXml As String, XMLSchema As String, strparam As String
    Private strOprBrID As String, _ParentMnuId As String, _ParentScrId As String, _ParentXML As String, strScrMnVal As String
    Private _ScrXmlSchema As String
    Private strScrChangXML As String, strCrtdBy As String, SelectedItems As String, StrChrgId As String, strapprove As String, strchecksum As String, StrCommitFld As String, stradd As String, strCrtdDtTime As String
    Private strMsgID As String, StrDispFld As String, strscreenxml As String, strtxnflag As String
    ''' <summary>
    ''' These hold the Boolean results of the connection and transaction calls. Only FnDeleteFrmDB
    ''' reads tranmode1, and it does so in its Finally block to decide whether a rollback is still
    ''' needed.
    ''' </summary>
    Private tranmode1 As Boolean, tranmode2 As Boolean
    Private dsRtn As New DataSet, dsBy As New DataSet, DsSel As New DataSet, dss As New DataSet, dsdraft As New DataSet, dsChrgTmp As New DataSet, dsnew As New DataSet, DsObj As New DataSet, dsAddRef As New DataSet, dsAdd As New DataSet, dsDesc As New DataSet, dssnew As New DataSet, dssupd As New DataSet, dsreturn As New DataSet
    Private DRW As DataRow, dradd As DataRow
    ''' <summary>
    ''' FnAssignToDS reads inti as its row index. Every method that loops declares its own local
    ''' inti, and no method assigns this field, so it stays at its default value of 0.
    ''' </summary>
    Private StrUnRet(2) As String, StrAddRet(2) As String, StrRetLcl() As String = New String(2) {}, Ret() As String = New String(2) {}, RetDesc() As String = New String(2) {}, strAppRet() As String = New String(2) {}, StrSelChkLstItems() As String, inti As Integer, IntVald As Integer

    ''' <summary>
    ''' Builds the first response for the screen. It parses strXml into a fresh DETAIL dataset,
    ''' opens and closes a connection under strUnqID, and returns "-1" with the XML rebuilt from
    ''' that dataset and any messages gathered while parsing.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' This local dsRtn hides the class field of the same name. The field that FnSetToDB
            ' and FnFetchFrmDB use is not changed by this method.
            Dim dsRtn As New DataSet
            Dim sRet(2) As String

            dsRtn.DataSetName = "DETAIL"
            'Get the variables from the base class
            FnAssgnEvToStr(strXml, ColnEntVar, dsRtn)

            'Initalising the XML Message
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strErrMsg, _ScrXmlSchema)

            'Making default connection as false
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strConn)

            ' No query runs on this connection. It is closed straight away, so later calls on the
            ' same strUnqID start from a closed connection.
            objtxn.FuncCloseConnection(strUnqID)

            ' Always reports success. Any parsing problems reach the caller only as messages
            ' inside the returned XML.
            sRet(0) = "-1"
            sRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)
            Return sRet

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

    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the request and copies the session values the other methods depend on into fields. VB
    ''' name lookup ignores case, so ds inside this method is the ByRef DS parameter, and the
    ''' caller's dataset is the one that gets filled. Session values are read from the ColnEntVar
    ''' field. Each entry point must call this first, because strConn, strUnqID, strOPRTN, strlang
    ''' and strMnuID are set only here or in FnView.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try

            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)

            ' The connection string comes from the configuration object on every call, so a
            ' configuration change takes effect on the next request.
            strConn = objBbkConfig.GetCnStr
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The connection key is the user ID, then the menu ID, then the request date-time,
            ' with every space removed. For example, "U1", "M2" and "T 3" give "U1M2T3". Two
            ' requests with the same user, menu and timestamp would share a key.
            strUnqID = strCrtdBy & strMnuID & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Carries out every write operation and chooses the path from strOPRTN. NC and GC insert and
    ''' queue for approval, MC modifies, NF saves a new draft, GF updates a draft, A approves and R
    ''' rejects. Each path begins a ReadCommitted transaction and sets strtxnflag to "Y", then
    ''' resets it to "N" after its commit or rollback. The Finally block rolls back if an exception
    ''' leaves the flag at "Y", and it always closes the connection. AllowOverride is passed
    ''' unchanged to the data-access methods on the A and R paths.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim strChrgCmp() As String, dss As New DataSet, dsss As New DataSet, dsprint As New DataSet, dsout As New DataSet
            Dim strOutPut() As String, strAccno() As String, strDetlValidate() As String, strChrgeValidate() As String, decSancAmt As Decimal, inti As Integer, intIndex As Integer, strAddress As String, strBrIDLen As String, strConstCode As String, strMemType As String, strToken As String, strCustSerData As String, strSelection As String, strtempCusID As String, dscusside As DataSet, strConstype As String, dr As DataRow, dssup As New DataSet, dsnewup As DataSet, strSignSubID As String

            Dim STRREALTOKENAMT As String, strVRealToken As String, strRealtokenDate As String, strRealtoken As String, dsreal As DataSet, dsRealtoken As DataSet, strRturnOut As String, dsRepatriate As DataSet, dsRepa As DataSet, Decsavamt As Decimal, dsACNo As DataSet, strNewAutoNum As String, strAutoNum As String
            Dim strConstcode1 As String, dsconsty As DataSet, strConsty As String, strAddStr() As String, strBrIdLcl As String, strMapBr As String, strSYSCGLGinID As String, strSYSCGLGoutID As String, strSYSPGLGinID As String, strSYSPGLGoutID As String, strSch As String, strOprtnMode As String, strCusNm As String, strIsEdit As String, strNomiAmt As String, dsretout As DataSet
            Dim lintCnt As Integer, str_Susp_Eff_Date As String, str_Susp_Eff_Time As String, strDateInWords As String, xmlDat As String, dsnewadd As DataSet

            Dim daAcctBal As String, decAcctBal As Decimal, dsChrgeTemp As DataSet, intChrgCount As Integer, strNewCusID As String, stradd As String, dsAdd As DataSet, dsAddRef As DataSet, dsAppUp As DataSet, dsAppDel As DataSet, dsstrXml As DataSet, dradd As DataRow, strPrd As String, strCus As String, strParamLcl As String

            Dim inti1 As Integer, strSeqXml As String, strSeqNo As String, strErrMsgSeq As String, dsOprTmst As DataSet, dsOprTmstAutonum As DataSet, StrPurposeLcl As String, strErrMsgLcl As String, strSeqNo1 As String, strErrMsgSeq1 As String
            Dim dtLoanAmt As New DataSet, dsLoanAccts As DataSet, dsNewLoanAccts As DataSet, StrLnAcctLnk As String, strLoanAcctNo As String, strNewLoanAcctNo As String, strREsMsg As String

            Dim dsNomiUp As DataSet, strREsMsg1 As String, strLnSchMstXml As String, SANCTIONAMT As String

            Dim strAppXml As String, dsUpdRef As DataSet

            Dim dradd1 As DataRow

            dsUpdRef = New DataSet
            dss = New DataSet
            dsss = New DataSet
            strAddStr = New String(2) {}
            dsRealtoken = New DataSet
            dsreal = New DataSet
            strAccno = New String(2) {}
            dsprint = New DataSet
            dsout = New DataSet
            dsretout = New DataSet
            dsAdd = New DataSet
            Dim strTokenAdd() As String = New String(2) {}
            dsNomiUp = New DataSet

            ' StrCommitFld starts at "-1", which means commit. Any step that fails sets it to "0",
            ' and later steps test it to decide the message and whether to commit or roll back.
            strPKID = "0"
            StrCommitFld = "-1"

            'Get the variables from the base class
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            'Initalising the XML Message
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strErrMsg, _ScrXmlSchema)
            ' The screen ID, not the menu ID, fills _ParentMnuId. The NC and GC path touches the
            ' unauthorized queue only when this value is not empty.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            'Get the variables from the XML

            strBrID = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            ' EmpNo supplies both strCusID and strSignSubID. Throughout this method the pay master
            ' is keyed by employee number.
            strCusID = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strSignSubID = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strBusnDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The unauthorized-queue and draft key joins EmpNo and DEmpNo with a pipe. For
            ' example, EmpNo "105" and DEmpNo "7" give "105|7". Approve and reject look the queued
            ' record up by the same key, so both values must match what was sent at insert time.
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo") & "|" & dsRtn.Tables("TBLCONTROL").Rows(0)("DEmpNo")
            strtblName = dsRtn.Tables(0).TableName
            'Create connection
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strConn)
            'Validation on unauth
            strOprBrID = "1"

            ' This path queues the raw request (the ds field) for approval and writes dsRtn
            ' through FnInsPayMst. It returns from inside the branch, so the common tail at the
            ' end of the method is skipped, although the Finally block still closes the
            ' connection.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strXml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                If _ParentMnuId <> "" Then
                    ' The insert happens only when the fetch returns "0". Any other fetch result
                    ' skips the insert and leaves StrCommitFld unchanged, so FnInsPayMst alone
                    ' decides the outcome.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, strOprBrID, strSignSubID, strCrtdBy, strCrtdDtTime, strXml)
                        If Ret(0) <> "-1" Then StrCommitFld = "0"
                    End If
                End If

                strXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnInsPayMst(strUnqID, strBrID, strCusID, strXml)


                ' "-1" from the DAL and the queue means the insert succeeded: message P020 and
                ' commit. Otherwise E001 and rollback.
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    strRet(0) = "-1"
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    strRet(0) = "0"
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
                ' The reply is built from dsRtn whichever way the transaction ended, so the screen
                ' gets its own data back together with either the P020 or the E001 message.
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)
                Return strRet
            ElseIf strOPRTN = "MC" Then
                ' Modification goes through the same FnInsPayMst as insert, but it skips the
                ' unauthorized queue and reports P001 on success. This path also returns directly.
                strXml = objTDll.FnDSToXML(dsRtn)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strLclRet = objdal.FnInsPayMst(strUnqID, strBrID, strCusID, strXml)

                If strLclRet(0) = "-1" Then
                    strRet(0) = "-1"
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    strRet(0) = "0"
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)
                Return strRet
            ElseIf strOPRTN = "NF" Then
                'Creating the connection for draft
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' The draft saves dsRtn under strMnuID and the EmpNo|DEmpNo key. StrDispFld is
                ' assigned only by FnDeleteFrmDB in this class, so here it holds whatever an
                ' earlier call on this instance left, or Nothing.
                strscreenxml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdraft.FnInsertDraft(strUnqID, strMnuID, strScrMnVal, strOprBrID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                ' The message and the commit decision both read StrCommitFld, so they always
                ' agree. P005 goes with commit and E001 goes with rollback. The result then falls
                ' through to the common tail, which serializes dsRtn.
                If StrCommitFld = "-1" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    strRet(0) = "-1"
                Else
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strRet(0) = "0"
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
                ' Updating the draft
            ElseIf strOPRTN = "GF" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' Draft update serializes the raw request dataset ds, not dsRtn. It uses the
                ' HDU_PK_ID read from TBLCONTROLDEF as the key of the draft row to replace.
                strscreenxml = objTDll.FnDSToXML(ds)
                strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                    strRet(0) = "-1"
                Else
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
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
                ' Approval reads the primary key from ds and removes the stored record for that
                ' key. It then writes dsRtn through FnAppPayMst, whose result in strLclRet is
                ' checked only by the status "2" path below. FnApprove's status then selects what
                ' else happens.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                objdal.FnDelAuthRec(strUnqID, CInt(strPKID))

                strXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnAppPayMst(strUnqID, strBrID, strCusID, strXml)

                strAppRet = objuna.FnApprove(strUnqID, strMnuID, strScrMnVal, strOprBrID, strCrtdBy, strCrtdDtTime)

                ' Status "1" rebuilds the approved record. The approved payload becomes dsnew, the
                ' customer master is updated from it, and the address rows are saved under the
                ' same transaction. The unauthorized entry is deleted only after the master update
                ' succeeds.
                If strAppRet(0) = "1" Then
                    Dim dsaudtmst As New DataSet, dsaudtnew As New DataSet, dsaudtdel As New DataSet
                    Dim strClosAcctFlg As String

                    dssupd = New DataSet
                    ' Row 0 of the approval result holds the stored screen XML in column 0. The
                    ' remaining columns hold approval values that get copied into each target
                    ' table, which is why the loops below start at column 1.
                    dssupd = objTDll.FnXMLToDS(strAppRet(1), "")

                    dsUpdRef = New DataSet
                    dsUpdRef = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                    dsnew = dsUpdRef.Copy

                    ' FnAssignToDSApp adds each approval column to CUS_tCusMst when it is missing
                    ' and writes its value to every row. Empty values never overwrite what is
                    ' already there.
                    For iCntr As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        Call FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(iCntr).ToString, dssupd.Tables(0).Rows(0)(iCntr), "CUS_tCusMst")
                    Next

                    Dim RowsDetails1 As String

                    ' The detail grid is kept as XML inside a single cell. It is converted to
                    ' element format, renamed ITEMDET, stamped with the approval columns, and
                    ' converted back to attribute format before being written back. An empty cell
                    ' or an empty grid leaves the cell as it was.
                    RowsDetails1 = dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                    If RowsDetails1 <> "" Then

                        dsnewadd = objTDll.FnXMLToDS(RowsDetails1, "")

                        If dsnewadd.Tables.Count > 0 Then
                            If dsnewadd.Tables(0).Rows.Count > 0 Then
                                RowsDetails1 = objTDll.FnXMLInEltFrmt(dsnewadd)

                                dsnewadd = objTDll.FnXMLToDS(RowsDetails1, "")
                                dsnewadd.Tables(0).TableName = "ITEMDET"

                                For iCntr As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                                    Call FnAssignToDSApp(dsnewadd, dssupd.Tables(0).Columns(iCntr).ToString, dssupd.Tables(0).Rows(0)(iCntr), "ITEMDET")
                                Next
                                dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnewadd)
                            End If
                        End If
                    End If

                    ' The description grid gets the same round trip as the detail grid. This
                    ' branch does not check the table or row count after parsing, so any non-empty
                    ' value here must parse into at least one table.
                    Dim StrHdnFldsGrd As Object = dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")

                    If StrHdnFldsGrd <> "" Then
                        dsDesc = objTDll.FnXMLToDS(StrHdnFldsGrd, "")
                        Dim RowsDetails2 As String = objTDll.FnXMLInEltFrmt(dsDesc)

                        dsDesc = objTDll.FnXMLToDS(RowsDetails2, "")
                        dsDesc.Tables(0).TableName = "ITEMDET"
                        For iCntr As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            Call FnAssignToDSApp(dsDesc, dssupd.Tables(0).Columns(iCntr).ToString, dssupd.Tables(0).Rows(0)(iCntr), "ITEMDET")
                        Next
                        dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDesc)
                    End If

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim strParamXml As String

                    strParamXml = "N"
                    Dim strDeleteYN = "Y"


                    ' strCusID now comes from the first table of dsRtn. From this point it
                    ' replaces the EmpNo value set earlier and serves as the ID the address rows
                    ' are saved under.
                    strCusID = dsRtn.Tables(0).Rows(0)("CusId")
                    strAutoNum = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                    ''\\Branch Validation
                    dsconsty = New DataSet
                    ' The constitution type maps to one letter of the new customer ID.
                    ' "Individual" gives I, "Institution" gives N, and any other value gives T.
                    ' The lookup must return at least one row.
                    dsconsty = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")), "")
                    strConsty = dsconsty.Tables(0).Rows(0)("ConstType")
                    If strConsty = "Individual" Then
                        strConstype = "I"
                    ElseIf strConsty = "Institution" Then
                        strConstype = "N"
                    Else
                        strConstype = "T"
                    End If

                    ' Pads the branch ID to three characters. "5" becomes "005", "12" becomes
                    ' "012", and an empty ID becomes "00". IDs of three or more characters stay as
                    ' they are.
                    If Len(strBrID) <= 1 Then
                        strBrID = "00" & strBrID
                    ElseIf Len(strBrID) >= 2 And Len(strBrID) < 3 Then
                        strBrID = "0" & strBrID
                    End If

                    ' The share type maps to the first letter of the ID. ASREP and ASINST give A
                    ' in any letter case, only an exact upper-case "BS" gives B, and anything else
                    ' gives N.
                    strtempCusID = dsnew.Tables("TBLCONTROL").Rows(0)("ShrType")

                    If UCase(strtempCusID) = "ASREP" Or UCase(strtempCusID) = "ASINST" Then
                        strtempCusID = "A"
                    ElseIf strtempCusID = "BS" Then
                        strtempCusID = "B"
                    Else
                        strtempCusID = "N"
                    End If

                    ' The new ID joins share letter, padded branch, constitution letter, AutoNum
                    ' and strDeleteYN (always "Y" here). For example, share type "BS", branch "7",
                    ' Individual and AutoNum "123" give "B007I123Y".
                    strNewCusID = strtempCusID + strBrID + strConstype + strAutoNum + strDeleteYN

                    ' A changed ID is written to TBLCONTROL.NewCusID and reported through P010,
                    ' with the new ID added after the message text. Trim on both sides means that
                    ' spaces alone never count as a change.
                    If strCusID.Trim <> strNewCusID.Trim Then
                        dsnew.Tables("TBLCONTROL").Rows(0)("NewCusID") = strNewCusID.Trim
                        strMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strtblName, "CusID")
                        strMsgParam = clsXMLMessage.FnAssgnMsgParam(strMsgParam & "|" & strMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P010", "PROCESS", strMsgParam & " " & strNewCusID, "")
                    End If

                    ' When any charge is selected, the approval date and approver are stamped on
                    ' every CUS_tAcctCharges row before the master update.
                    SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                    If SelectedItems <> "" Then
                        Call FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                        Call FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                    End If

                    ' The customer master update receives dsnew as full screen XML and "N" as its
                    ' parameter flag. It returns the status and messages in strLclRet, which the
                    ' next call can still change.
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strErrMsg), AllowOverride, strParamXml, strDeleteYN, strOPRTN, _ScrXmlCaption)

                    ' This check runs against the raw request ds, not dsnew. When child records
                    ' fail validation, it changes strLclRet to "0" and its messages, which the
                    ' test below turns into a rollback.
                    FnChkChildApproval(strUnqID, ds, strLclRet)

                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    ' On failure the DAL's message XML replaces strErrMsg, the transaction rolls
                    ' back, and the method returns at once. The address save and the common tail
                    ' are skipped, while the Finally block still closes the connection.
                    If StrCommitFld = "0" Then
                        strErrMsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)

                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        Return strLclRet
                    End If

                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If

                    'if acctmst updated,then go for address update 
                    If strLclRet(0) = "-1" Then
                        Dim dsaddadd As DataSet, strXMLADD As String
                        dssnew = New DataSet
                        stradd = ""
                        dssnew = dsnew.Copy
                        ' Column 0 of TBLCONTROL row 0 carries the address grid as XML. An empty
                        ' value means there are no addresses, and the commit then depends only on
                        ' the steps already run.
                        xmlDat = dssnew.Tables("TBLCONTROL").Rows(0)(0)
                        If xmlDat <> "" Then

                            dsAddRef = New DataSet
                            dsAddRef = objTDll.FnXMLToDS(xmlDat, "")

                            xmlDat = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(xmlDat, "")

                            'Move all Dataset values to non DataSet values
                            dsAdd.Tables.Add("ITEMDET")
                            ' dsAdd has exactly one ITEMDET row. It is refilled with each address
                            ' row in turn, so each pass produces one address and the previous
                            ' pass's values are overwritten column by column.
                            dradd1 = dsAdd.Tables("ITEMDET").NewRow

                            dsAdd.Tables("ITEMDET").Rows.Add(dradd1)
                            For intIndex = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For intadd As Integer = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    ' Columns are created only on the first row, so every address
                                    ' row must have the same column layout as the first.
                                    If intIndex = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intadd).ColumnName)
                                    End If
                                    dsAdd.Tables("ITEMDET").Rows(0)(intadd) = dsAddRef.Tables(0).Rows(intIndex)(intadd)
                                Next
                                'find whether the row exists or not for the updatation . if the row not exists(add the fields not in return xml) 
                                If intIndex = 0 Then
                                    ' The approval columns are added only on the first pass. Later
                                    ' passes reuse the same row, which keeps those values because
                                    ' the copy loop overwrites only the address columns.
                                    For inti1 = 1 To dssupd.Tables(0).Columns.Count - 1
                                        Call FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(inti1).ToString, dssupd.Tables(0).Rows(0)(inti1), "ITEMDET")
                                    Next
                                End If
                                xmlDat = objTDll.FnXMLInAttrFrmt(dsAdd)

                                ' Each address becomes an attribute-format fragment under purpose
                                ' "CUS", the current customer ID and sub ID "1". Because strOPRTN
                                ' is "A" here, FnAssignAddsToDS takes its approval branch.
                                strXMLADD = FnAssignAddsToDS("CUS", strCusID, "1", xmlDat, strCrtdDtTime, strCrtdBy, strOPRTN)



                                stradd = stradd + strXMLADD

                            Next intIndex

                            ' Each fragment's own NewDataSet wrapper is removed and the whole list
                            ' is wrapped once. For example, two fragments
                            ' "<NewDataSet><a/></NewDataSet>" and "<NewDataSet><b/></NewDataSet>"
                            ' become "<NewDataSet><a/><b/></NewDataSet>".
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                            ' All addresses are saved in one call inside the same transaction. A
                            ' failure here sets StrCommitFld to "0", which rolls back the customer
                            ' update and the queue deletion as well.
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")

                            If StrAddRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                    End If

                    ' The final message depends only on StrCommitFld. The common tail appends it
                    ' and then commits or rolls back from the same flag.
                    If StrCommitFld = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                    'If the return Result is 2 means Approved one is Rejected
                ElseIf strAppRet(0) = "2" Then
                    ' No database step runs for this status, so the commit flag stays "-1", and
                    ' P003 tells that FnAppPayMst approved the pay master.
                    If strLclRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                    End If
                    ' P014 is appended in the common tail, and the commit goes ahead because
                    ' nothing on this path changes StrCommitFld.
                    strMsgID = "P014"
                    'Checkprinting
                ElseIf strAppRet(0) = "3" Then
                    ' Status "3" always ends in rollback, with message P007.
                    strMsgID = "P007"
                    StrCommitFld = "0"
                    'checkchild 
                ElseIf strAppRet(0) = "4" Then
                    ' Status "4" runs the DAL child-approval check on dsRtn and then the class's
                    ' own check on ds. Only when both pass is the unauthorized entry deleted and
                    ' message V040 chosen.
                    strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg), AllowOverride, _ScrXmlCaption)
                    FnChkChildApproval(strUnqID, ds, strLclRet)

                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "0" Then
                        strErrMsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)

                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        strRet(0) = "0"
                        StrCommitFld = "0"
                    End If
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMnVal, strOprBrID)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        strMsgID = "V040"
                    End If
                    'If the result is 5 means Already approved
                ElseIf strAppRet(0) = "5" Then
                    ' Status "5" always ends in rollback, with message P008.
                    strMsgID = "P008"
                    StrCommitFld = "0"
                End If
                ' strMsgID is a class field, so when the status matches none of the cases above it
                ' keeps the value set by an earlier call on this instance.
                If strMsgID = "" Then
                    strErrMsg = strErrMsg
                Else
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                End If
                ' The commit decision also sets the status returned to the caller: "-1" after
                ' commit and "0" after rollback.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                    strRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                    strRet(0) = "0"
                End If
                ' Reject operation - function call
            ElseIf strOPRTN = "R" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                ' The reject path first rejects the queued entry. Only when that returns "-1" is
                ' the customer master updated with close flag "R" and delete flag "N".
                strAppRet = objuna.FnReject(strUnqID, strMnuID, strScrMnVal, strOprBrID)
                If strAppRet(0) = "-1" Then

                    Dim strClosAcctFlg As String
                    Dim strDeleteYN As String
                    strClosAcctFlg = "R"
                    strDeleteYN = "N"
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg), AllowOverride, strClosAcctFlg, strDeleteYN, strOPRTN, "")
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrCommitFld = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        strRet(0) = "-1"
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strRet(0) = "0"
                    End If

                Else
                    ' A failed reject returns FnReject's own status unchanged in element 0,
                    ' together with E001, so the caller can tell the failure codes apart.
                    StrCommitFld = "0"
                    strRet(0) = strAppRet(0)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            End If
            ' Common tail for the draft, approve and reject paths, and for any unmatched operation
            ' tag. It always rebuilds the reply from dsRtn and the accumulated messages.
            strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)
            Return strRet

        Catch ex As Exception
            Throw
        Finally
            ' strtxnflag is still "Y" only when an exception was thrown between beginning the
            ' transaction and its commit or rollback. The rollback here releases that transaction
            ' before the connection is closed.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Runs the back-office child-approval check for the account in ds and folds its errors into
    ''' the caller's result. It reads branch and product from CUS_tCusMst and CUS_tShrAcctMst, and
    ''' it overwrites the shared strBrID and strPrdID fields. When the check returns "0", every
    ''' error row becomes an ERROR message, strLclRet(0) becomes "0" and strLclRet(1) becomes the
    ''' full message list. Otherwise strLclRet is left as it was.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim inti1 As Integer, strValdErr As String, strBODte As String, strRtnErr As String, strChkAcctID As String
            Dim strUnAuthErr() As String, dsValidate As DataSet
            strUnAuthErr = New String(2) {}
            strBODte = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strBrID = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdID = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strChkAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            strUnAuthErr = objdal.FnCusChkBOChildApproval(strUnqID, strBrID, strPrdID, strChkAcctID, strBODte)
            ' When the caller's result has already failed, its message XML becomes the base, so
            ' child errors are added after the earlier messages instead of replacing them.
            If strLclRet(0) = "0" Then
                strErrMsg = strLclRet(1)
            End If
            dsValidate = New DataSet
            If strUnAuthErr(0) = "0" Then
                dsValidate = objTDll.FnXMLToDS(strUnAuthErr(1), "")
                For inti1 = 0 To dsValidate.Tables(0).Rows.Count - 1
                    strLclRet(0) = strUnAuthErr(0)
                    strerrmsg1 = objTDll.FNReadResource(dsValidate.Tables(0).Rows(inti1)("ERRORNO"), strlang, "MSG")
                    ' The error number selects a resource text in the user's language. The VALUE
                    ' column supplies the parameters that FnAssgnMsgParam places into that text.
                    strRtnErr = clsXMLMessage.FnAssgnMsgParam(dsValidate.Tables(0).Rows(inti1)("VALUE"), strerrmsg1)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, dsValidate.Tables(0).Rows(inti1)("ERRORNO"), "ERROR", strRtnErr, "")
                    strLclRet(1) = strErrMsg
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads a record for display using the class field strOPRTN, which FnView sets just before
    ''' calling this method. G reads a draft, U rebuilds the screen from the unauthorized store, and
    ''' H assembles a combined dataset from copied and fetched tables. The key comes from
    ''' TBLCONTROLDEF.HDU_PK_ID, and an empty key skips every lookup. Any result other than "-1"
    ''' gets V017 added for the G, H and U tags.
    ''' </summary>
    Private Function FnFetchSECLnHDU(ByVal strUnqID As String, ByVal strXml As String) As String()
        Dim dsUnAuth As New DataSet
        Dim dsRetLcl As New DataSet
        Dim dsFinal As New DataSet
        Dim dsBorr As New DataSet
        Dim dsTaxDed As New DataSet
        Dim dsSeclnhdu As New DataSet
        Dim dssuspadvperfrm As New DataSet
        Dim strAmt As String
        Dim strROI As String
        Dim strTenure As String
        Dim strNomiAmt As String
        Dim intTenureMonths As Integer
        Dim intTenureYears As Integer
        Dim intTenureDays As Integer
        Dim strSanctionDate As String
        Dim strIntParam As String
        Dim dssuspadv As New DataSet
        Dim strRTnCode As String
        Dim sTaskName As String
        Dim SANCTIONAMT As Double
        Dim dssusadvroi As DataSet
        Dim dsunauthdsroi As DataSet
        Dim strRepayTemp() As String = New String(1) {}
        Dim strPayDetl() As String = New String(1) {}
        Dim inti As Integer, inte As Integer, intValue As Integer
        Dim strHduROI() As String
        Dim strHduRPYDET() As String
        Dim strHduADD() As String = New String(2) {}
        Dim strAddRetUnath() As String = New String(2) {}
        Dim strPrdCriGrd() As String = New String(2) {}
        Dim strErrValue() As String = New String(2) {}
        Dim strIntParamValue() As String = New String(2) {}
        Dim dsCtrlDef As New DataTable("TBLCONTROLDEF")
        Dim strHduVAlue As String
        Dim dsRPYDetl As New DataSet
        Dim dsUnAuthroi As New DataSet
        Dim dsroi As New DataSet
        Dim dsLoanDetl As New DataTable("CUS_tCusMst")
        Dim dsUnAuthDetl As New DataSet
        Dim dsValue As New DataSet

        Try
            'Getting the values from the xml into the dataset
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' Builds the screen key as branch, product and account joined by pipes. For example,
            ' "1", "L2" and "30" give "1|L2|30".
            strScrMVal = ds.Tables("LON_tInstEnt").Rows(0)("BrID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("PrdID") + "|"
            strScrMVal = strScrMVal + ds.Tables("LON_tInstEnt").Rows(0)("AcctID")

            strAcctID = ds.Tables("LON_tInstEnt").Rows(0)("AcctID")
            strPrdID = ds.Tables("LON_tInstEnt").Rows(0)("PrdID")

            'if the sanctionamount is Nothing means ,then assign zero 
            If ds.Tables("LON_tInstEnt").Rows(0).IsNull("SanctionAmt") Then
                ds.Tables("LON_tInstEnt").Rows(0)("SanctionAmt") = "0"
            End If

            If strKeyID <> "" Then
                If strOPRTN = "G" Then
                    strPayDetl = objdraft.FnGetDraft(strUnqID, strKeyID)
                    If strPayDetl(0) = "-1" Then

                    End If
                ElseIf strOPRTN = "U" Then
                    ' The unauthorized store returns the saved screen XML in row 0, column 0. That
                    ' XML replaces ds entirely, which is why HDU_PK_ID is written back afterwards.
                    strRepayTemp = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strRepayTemp(0) = "-1" Then
                        dsUnAuthDetl = objTDll.FnXMLToDS(strRepayTemp(1), "")


                        ds = New DataSet
                        ds = objTDll.FnXMLToDS(dsUnAuthDetl.Tables(0).Rows(0)(0), "")
                        ' ROI becomes the attribute-format XML of strRetLcl(1) when that result
                        ' parses into at least one table. Otherwise it is set to "0.00", so the
                        ' ROI cell is never left empty.
                        If strRetLcl(0) = -1 Then
                            dsROI = objTDll.FnXMLToDS(strRetLcl(1), "")
                            If dsROI.Tables.Count > 0 Then
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsROI)
                            Else
                                ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            ds.Tables("TBLCONTROL").Rows(0)("ROI") = "0.00"
                        End If

                        ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                        dsUnAuthDetl.Tables(0).Rows(0)(0) = objTDll.FnXMLInEltFrmt(ds)
                        ' Marks the load as successful and returns the rebuilt screen XML instead
                        ' of the raw request.
                        strPayDetl(0) = "-1"
                        strPayDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If

                ElseIf strOPRTN = "H" Then
                    ' Copies each needed table out of ds so that the copies can be renamed,
                    ' extended and added to a new dataset. A DataTable belongs to only one DataSet
                    ' at a time.
                    Dim dsADDLON As New DataTable("LON_tInstEnt")
                    Dim dsRetLcl1 As New DataSet
                    Dim dsTemp As New DataTable("TBLCONTROL")
                    Dim dsRepayDetl As New DataTable("SAM_tAddDetl")
                    Dim dsOprFRAD As New DataTable("LON_tAcctCharges")
                    Dim dsOmTsk As New DataTable("TBLOMTASK")

                    'Copy the row values to a temp Dataset

                    dsADDLON = ds.Tables("LON_tInstEnt").Copy
                    dsTemp = ds.Tables("TBLCONTROL").Copy
                    dsCtrlDef = ds.Tables("TBLCONTROLDEF").Copy
                    dsRepayDetl = ds.Tables("SAM_tAddDetl").Copy
                    dsLoanDetl = ds.Tables("CUS_tCusMst").Copy
                    dsOprFRAD = ds.Tables("LON_tAcctCharges").Copy
                    dsOmTsk = ds.Tables("TBLOMTASK").Copy

                    dsBorr = objTDll.FnXMLToDS(strPayDetl(1), "")
                    dsTaxDed = objTDll.FnXMLToDS(strRepayTemp(1), "")

                    If strRepayTemp(0) = "-1" Then
                        dsRetLcl = objTDll.FnXMLToDS(strRepayTemp(1), "")
                        ' The first fetched table becomes the installment entry table, with an
                        ' added empty DBrID column. The table is renamed so that the screen finds
                        ' it under its expected name.
                        dsADDLON = dsRetLcl.Tables(0).Copy
                        dsADDLON.Columns.Add("DBrID", Type.GetType("System.String"))
                        dsADDLON.Rows(0)("DBrID") = ""
                        dsADDLON.TableName = "LON_tInstEnt"
                        dsOprFRAD.TableName = "LON_tAcctCharges"

                        strSanctionDate = dsRetLcl.Tables(0).Rows(0)("SanctionDt")

                        intTenureMonths = dsRetLcl.Tables(0).Rows(0)("TenureMonths")
                        intTenureYears = dsRetLcl.Tables(0).Rows(0)("TenureYears")
                        SANCTIONAMT = dsRetLcl.Tables(0).Rows(0)("SanctionAmt")

                        If dsRetLcl.Tables.Contains("Table1") = True Then

                            For inte = 0 To dsRetLcl.Tables(1).Rows.Count - 1

                                ' Joins charge IDs with pipes, with no pipe after the last one.
                                ' Starting from an empty ChargeId, rows C1, C2 and C3 give
                                ' "C1|C2|C3", and a single row gives just "C1".
                                If dsRetLcl.Tables(1).Rows.Count - 1 = inte Or dsRetLcl.Tables(1).Rows.Count = 1 Then
                                    DRW = dsOprFRAD.Rows(0)
                                    DRW.Item("ChargeId") = DRW.Item("ChargeId") + dsRetLcl.Tables(1).Rows(inte)(0)
                                Else
                                    DRW = dsOprFRAD.Rows(0)
                                    DRW.Item("ChargeId") = DRW.Item("ChargeId") + dsRetLcl.Tables(1).Rows(inte)(0) & "|"
                                End If
                            Next
                            dsOprFRAD.TableName = "LON_tAcctCharges"

                            'Customer table
                            dsLoanDetl = New DataTable
                            ' When a charge table exists, the customer data is the third fetched
                            ' table. Otherwise it is the second, so which index is used depends on
                            ' whether Table1 came back.
                            dsLoanDetl = dsRetLcl.Tables(2).Copy
                        Else
                            dsOprFRAD.TableName = "LON_tAcctCharges"

                            dsLoanDetl = New DataTable
                            dsLoanDetl = dsRetLcl.Tables(1).Copy
                        End If
                        dsLoanDetl.TableName = "CUS_tCusMst"
                        ' The key is blanked on the copied table and set back to strKeyID once
                        ' that table is inside dsFinal. The assembled dataset therefore carries
                        ' the requested key.
                        dsCtrlDef.Rows(0)("HDU_PK_ID") = ""
                        dsCtrlDef.TableName = "TBLCONTROLDEF"

                        If dsBorr.Tables(0).Rows(0)("AcctLevelAdd") = "N" Then
                        Else

                        End If
                        dsTemp.TableName = "TBLCONTROL"
                        ' IntParam is added when it is missing, so the assignment works whichever
                        ' table layout the request sent.
                        If dsTemp.Columns.Contains("IntParam") Then
                            dsTemp.Rows(0)("IntParam") = strAccparam(1)
                        Else
                            dsTemp.Columns.Add("IntParam", Type.GetType("System.String"))
                            dsTemp.Rows(0)("IntParam") = strAccparam(1)
                        End If


                        If strRetLcl(0) = -1 Then
                            dsROI = objTDll.FnXMLToDS(strRetLcl(1), "")
                            If dsROI.Tables.Count > 0 Then
                                dsTemp.Rows(0)("ROI") = objTDll.FnXMLInAttrFrmt(dsROI)
                            Else
                                dsTemp.Rows(0)("ROI") = "0.00"
                            End If
                        Else
                            dsTemp.Rows(0)("ROI") = "0.00"
                        End If


                        If strAddRetUnath(0) = "-1" Then

                            Dim dsNewAdd As New DataSet


                            dsNewAdd = New DataSet
                            dsNewAdd = objTDll.FnXMLToDS(dsBorr.Tables(0).Rows(0)("Address"), "")

                            dsRepayDetl = New DataTable
                            dsRepayDetl.Columns.Add("ADDRESS", Type.GetType("System.String"))
                            DRW = dsRepayDetl.NewRow
                            dsRepayDetl.Rows.Add(DRW)

                            dsRepayDetl.Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsNewAdd)
                            dsRepayDetl.TableName = "SAM_tAddDetl"

                            dsTemp.Rows(0)("AddressHdn") = objTDll.FnXMLInAttrFrmt(dsNewAdd)
                        End If
                        dsFinal = New DataSet

                        dsFinal.Tables.Add(dsADDLON)
                        dsFinal.Tables.Add(dsTemp)
                        dsFinal.Tables.Add(dsCtrlDef)

                        dsFinal.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID

                        dsFinal.Tables.Add(dsRepayDetl)
                        dsFinal.Tables.Add(dsLoanDetl)
                        dsFinal.Tables.Add(dsOprFRAD)
                        dsFinal.Tables.Add(dsOmTsk)
                        dsFinal.DataSetName = "DETAIL"

                        SANCTIONAMT = dsFinal.Tables("LON_tInstEnt").Rows(0)("SanctionAmt")
                        intTenureYears = dsFinal.Tables("LON_tInstEnt").Rows(0)("TenureYears")
                        intTenureMonths = dsFinal.Tables("LON_tInstEnt").Rows(0)("TenureMonths")
                        intTenureDays = dsFinal.Tables("LON_tInstEnt").Rows(0)("TenureDays")
                        strSanctionDate = dsFinal.Tables("LON_tInstEnt").Rows(0)("SanctionDt")
                        strROI = dsFinal.Tables("TBLCONTROL").Rows(0)("ROI")
                        ' ROI is treated as XML only when it is not empty and not one of the zero
                        ' literals "0.00", "0.0", "0" and "0.". In that case NETROI is read from
                        ' the first row of that XML. Every other value gives "0.00".
                        If strROI <> "" And Not strROI = "0.00" And Not strROI = "0.0" And Not strROI = "0" And Not strROI = "0." Then
                            strHduVAlue = objTDll.FnXMLToDS(dsFinal.Tables("TBLCONTROL").Rows(0)("ROI"), "").Tables(0).Rows(0)("NETROI")
                        Else
                            strHduVAlue = "0.00"
                        End If
                        strIntParam = dsFinal.Tables("TBLCONTROL").Rows(0)("IntParam")
                        If strIntParam <> "" Then
                        End If
                        ' Each supported task name sets which installment labels are shown through
                        ' FnTaskGroup. A "NaN" or "INF" value in the first cell of TBLRPYDET
                        ' zeroes the related installment fields. Any other task name returns "0"
                        ' straight away with V017.
                        If sTaskName = "EFIFR" Then
                            dsRPYDetl = objTDll.FnXMLToDS(strHduRPYDET(1), "")
                            ' These calls leave IsNewDataRow at its default, so each call
                            ' overwrites the same last TBLOMTASK row instead of adding a new one.
                            Call FnTaskGroup(dsFinal, "LBLInstallmentAmount", "n", "n", "y", "y", "n")
                            Call FnTaskGroup(dsFinal, "LBLFirstMonInst", "n", "y", "y", "n", "n")
                            Call FnTaskGroup(dsFinal, "LBLRestMonthInst", "n", "y", "y", "n", "n")
                            ''\\Amount based validation on Hdu values
                            If dsRPYDetl.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" And dsRPYDetl.Tables("TBLRPYDET").Rows(0)(0) <> "INF" Then
                            Else
                                dsFinal.Tables("TBLCONTROL").Rows(0)("FirstMonInst") = "0.00"
                                dsFinal.Tables("TBLCONTROL").Rows(0)("RestMonthInst") = "0.00"
                            End If
                        ElseIf sTaskName = "EFI" Then
                            dsRPYDetl = objTDll.FnXMLToDS(strHduRPYDET(1), "")
                            Call FnTaskGroup(dsFinal, "LBLInstallmentAmount", "n", "y", "y", "n", "n")
                            Call FnTaskGroup(dsFinal, "LBLFirstMonInst", "n", "n", "y", "y", "n")
                            Call FnTaskGroup(dsFinal, "LBLRestMonthInst", "n", "n", "y", "y", "n")
                            ''\\Amount based validation on Hdu values
                            If dsRPYDetl.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsRPYDetl.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                            Else
                                dsFinal.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "0.00"
                            End If
                        ElseIf sTaskName = "DBM" Then
                            dsRPYDetl = objTDll.FnXMLToDS(strHduRPYDET(1), "")
                            Call FnTaskGroup(dsFinal, "LBLInstallmentAmount", "n", "y", "y", "n", "n")
                            Call FnTaskGroup(dsFinal, "LBLFirstMonInst", "n", "n", "y", "y", "n")
                            Call FnTaskGroup(dsFinal, "LBLRestMonthInst", "n", "n", "y", "y", "n")
                            ''\\Amount based validation on Hdu values
                            If dsRPYDetl.Tables("TBLRPYDET").Rows(0)(0) <> "INF" And dsRPYDetl.Tables("TBLRPYDET").Rows(0)(0) <> "NaN" Then
                            Else
                                dsFinal.Tables("TBLCONTROL").Rows(0)("InstallmentAmount") = "0.00"
                            End If
                        Else
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                            strErrValue(0) = "0"
                            strErrValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                            Return strErrValue
                        End If


                    End If
                    strPayDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                End If
            Else
                strPayDetl(0) = "0"
                strPayDetl(1) = strXml
            End If

            ' When the result is not "-1", V017 is added for the G, H and U tags, and the reply is
            ' rebuilt from ds so that the screen shows the message.
            If strPayDetl(0) = "-1" Then
            Else
                If strOPRTN = "G" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                ElseIf strOPRTN = "H" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                ElseIf strOPRTN = "U" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "Validation", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                End If
                strPayDetl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
            End If
            Return strPayDetl
        Catch ex As Exception
            Throw
        Finally
            ' Releases the local DataSet references whether the method returned or threw.
            dsUnAuth = Nothing
            dsRetLcl = Nothing
            dsFinal = Nothing
            dsBorr = Nothing
            dsTaxDed = Nothing
            dsSeclnhdu = Nothing
            dssuspadvperfrm = Nothing
            dssuspadv = Nothing
            dsRPYDetl = Nothing
            dsroi = Nothing
            dssusadvroi = Nothing
            dsunauthdsroi = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fills session fields from the request and then dispatches on screen ID and operation tag. On
    ''' screens other than LS11, LS14 and LS15, the G, U and H tags load the record through
    ''' FnFetchSECLnHDU and parse the result back into ds. Any other tag returns strRetVal as it was
    ''' declared.
    ''' </summary>
    Private Function FnView(ByVal strUnqID As String, ByVal strXml As String) As String()
        Dim dsTemp As New DataSet
        Dim strRetVal(2) As String

        Try

            'Getting the values from the xml into the dataset
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, XMLSchema)
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            'selecting the table name from the dataset
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' FnView sets strOPRTN itself because FnFetchSECLnHDU reads only the field and does
            ' not parse the session values again.
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            dsTemp = objTDll.FnXMLToDS(strGroupID(1), "")

            If strScrID = "LS11" Or strScrID = "LS14" Or strScrID = "LS15" Then


                Select Case strOPRTN
                    Case "G", "U", "H"

                        objXMLMsg.FuncGetXMLString(strRetVal(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                End Select
                Return strRetVal
            Else

                Select Case strOPRTN
                    Case "G", "U", "H"
                        strRetVal = FnFetchSECLnHDU(strUnqID, strXml)
                        objXMLMsg.FuncGetXMLString(strRetVal(1), ColnEntVar, ds, strErrMsg, XMLSchema)
                End Select
                Return strRetVal
            End If
        Catch ex As Exception
            Throw
        Finally
            dsTemp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches a pay master for display, keyed by the EmpNo and BranchId in TBLCONTROL. U loads the
    ''' queued unapproved version, M and V load the stored version, and N checks whether the
    ''' employee already has a pay master. Found records return "-1" and not-found records return
    ''' "1" with V017. The N duplicate check returns "0". The connection opened here is always
    ''' closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsRetLcl As New DataSet, dsHduRoi As DataSet, strSplChar As String() = {"|"}, dsFrFrqenc As DataSet
            Dim strFnlRet(1) As String, strFinlRet As String, strResMsg As String
            Dim strBordetl() As String = New String(2) {}, strCusSel() As String = New String(2) {}, strShddl() As String = New String(2) {}, strPayShrCus() As String = New String(2) {}, strLnDet() As String = New String(2) {}, strOprCharges() As String = New String(2) {}
            Dim dsPayFlg As DataSet, dsAppflg As DataSet, dsPayMstDEl As DataSet

            strLclRet = New String(2) {}
            dsRetLcl = New DataSet
            dsAdd = New DataSet

            'Get the variables from the base class
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            'Initalising the XML Message
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strErrMsg, _ScrXmlSchema)

            'Get the variables from the XML
            strBrID = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            ' In this class the customer ID variable holds the employee number, and it is the key
            ' passed to FnSelPayDetl and Fnvalidpay.
            strCusID = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") & "|" & dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strConn)

            'Unauthorised record
            If strOPRTN = "U" Then
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strFnlRet = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                If strFnlRet(0) = "-1" Then

                    dsRetLcl = objTDll.FnXMLToDS(strFnlRet(1), "")
                    ds = New DataSet
                    ' The queued screen XML replaces ds entirely. Its first table supplies the pay
                    ' fields that are then copied onto TBLCONTROL, where the screen reads them.
                    ds = objTDll.FnXMLToDS(dsRetLcl.Tables(0).Rows(0)(0), "")
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                    With ds.Tables("TBLCONTROL").Rows(0)
                        .Item("EmpNo") = ds.Tables(0).Rows(0)("EmpNo")
                        .Item("DEmpNo") = ds.Tables(0).Rows(0)("DEmpNo")
                        .Item("BranchID") = ds.Tables(0).Rows(0)("BranchID")
                        .Item("DBranchID") = ds.Tables(0).Rows(0)("DBranchID")
                        .Item("ScaleID") = ds.Tables(0).Rows(0)("ScaleID")
                        .Item("Basic") = ds.Tables(0).Rows(0)("Basic")
                        .Item("Bsic") = ds.Tables(0).Rows(0)("Bsic")
                        .Item("SplPay") = ds.Tables(0).Rows(0)("SplPay")
                        .Item("CshAllow") = ds.Tables(0).Rows(0)("CshAllow")
                        .Item("StrDt") = ds.Tables(0).Rows(0)("StrDt")
                        .Item("EndDt") = ds.Tables(0).Rows(0)("EndDt")
                        .Item("SplAlow") = ds.Tables(0).Rows(0)("SplAlow")
                        .Item("ConveyAlow") = ds.Tables(0).Rows(0)("ConveyAlow")
                        .Item("Washalow") = ds.Tables(0).Rows(0)("Washalow")
                        .Item("Qtrs") = ds.Tables(0).Rows(0)("Qtrs")
                        .Item("Qrstype") = ds.Tables(0).Rows(0)("Qrstype")
                        .Item("QrtAllow") = ds.Tables(0).Rows(0)("QrtAllow")
                        .Item("Hra") = ds.Tables(0).Rows(0)("Hra")
                        .Item("Gis") = ds.Tables(0).Rows(0)("Gis")
                        .Item("Vpf") = ds.Tables(0).Rows(0)("Vpf")
                        .Item("Rd") = ds.Tables(0).Rows(0)("Rd")
                        .Item("GradPay") = ds.Tables(0).Rows(0)("GradPay")
                        .Item("NewsAllow") = ds.Tables(0).Rows(0)("NewsAllow")

                    End With

                    With ds.Tables("TBLCONTROLDEF").Rows(0)
                        .Item("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    End With

                End If

                'End of checking
                If strFnlRet(0) = "0" Then
                    ' A "0" from the queue lookup means no queued record exists. The method
                    ' returns "1" with V017 so the caller can tell "not found" apart from success.
                    ' Any other non-success status falls through and returns "-1".
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Return strLclRet
                End If


                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)

                Return strLclRet

            ElseIf strOPRTN = "M" Or strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Loads the stored pay details by employee and branch and copies them onto
                ' TBLCONTROL. Unlike the U path, this one also fills DBsic from BasicDetl and
                ' fills the four value dates.
                strLclRet = objdal.FnSelPayDetl(strUnqID, strCusID, strBrID)
                If strLclRet(0) = "-1" Then
                    Dim dsret As New DataSet
                    Dim dsAcct As New DataSet
                    Dim dsPay As New DataSet
                    Dim dr As DataRow
                    dsPay = objTDll.FnXMLToDS(strLclRet(1), "")
                    With ds.Tables("TBLCONTROL").Rows(0)
                        .Item("EmpNo") = dsPay.Tables(0).Rows(0)("EmpNo")
                        .Item("BranchID") = dsPay.Tables(0).Rows(0)("BranchID")
                        .Item("ScaleID") = dsPay.Tables(0).Rows(0)("ScaleID")
                        .Item("Basic") = dsPay.Tables(0).Rows(0)("Basic")
                        .Item("Bsic") = dsPay.Tables(0).Rows(0)("Bsic")
                        .Item("DBsic") = dsPay.Tables(0).Rows(0)("BasicDetl")
                        .Item("SplPay") = dsPay.Tables(0).Rows(0)("SplPay")
                        .Item("CshAllow") = dsPay.Tables(0).Rows(0)("CshAllow")
                        .Item("StrDt") = dsPay.Tables(0).Rows(0)("StrDt")
                        .Item("EndDt") = dsPay.Tables(0).Rows(0)("EndDt")
                        .Item("SplAlow") = dsPay.Tables(0).Rows(0)("SplAlow")
                        .Item("ConveyAlow") = dsPay.Tables(0).Rows(0)("ConveyAlow")
                        .Item("Washalow") = dsPay.Tables(0).Rows(0)("Washalow")
                        .Item("Qtrs") = dsPay.Tables(0).Rows(0)("Qtrs")
                        .Item("Qrstype") = dsPay.Tables(0).Rows(0)("Qrstype")
                        .Item("QrtAllow") = dsPay.Tables(0).Rows(0)("QrtAllow")
                        .Item("Hra") = dsPay.Tables(0).Rows(0)("Hra")
                        .Item("Gis") = dsPay.Tables(0).Rows(0)("Gis")
                        .Item("Vpf") = dsPay.Tables(0).Rows(0)("Vpf")
                        .Item("Rd") = dsPay.Tables(0).Rows(0)("Rd")
                        .Item("GradPay") = dsPay.Tables(0).Rows(0)("GradPay")
                        .Item("NewsAllow") = dsPay.Tables(0).Rows(0)("NewsAllow")
                        .Item("ValueDt") = dsPay.Tables(0).Rows(0)("ValueDt")
                        .Item("GISValueDt") = dsPay.Tables(0).Rows(0)("GISValueDt")
                        .Item("VPFValueDt") = dsPay.Tables(0).Rows(0)("VPFValueDt")
                        .Item("RDValueDt") = dsPay.Tables(0).Rows(0)("RDValueDt")
                    End With

                End If

                If strLclRet(0) = "0" Then
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Return strLclRet
                End If

                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                Return strLclRet

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strLclRet = objdal.Fnvalidpay(strUnqID, strCusID)
                Dim dsnvc As New DataSet
                dsnvc = objTDll.FnXMLToDS(strLclRet(1), "")
                ' A "Y" in the first cell means a pay master already exists for this employee. The
                ' method returns "0" with a fixed P020 message, and no further loading is done.
                If dsnvc.Tables(0).Rows(0)(0) = "Y" Then
                    strFnlRet(0) = "0"
                    Dim strerrval As String
                    strerrval = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Already Exist</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strFnlRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrval)
                    Return strFnlRet
                Else
                    strFnlRet(0) = "-1"
                End If
            End If
            ' The session task name is set to ChkLstBoxLoad before serializing, so the reply
            ' produced by the N path and by unmatched tags carries that task name.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            strFnlRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)
            Return strFnlRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a customer master together with its queued unauthorized entries, all inside one
    ''' transaction. If the record is approved, child records are checked first and any child blocks
    ''' the delete with one validation message per child error. Otherwise the child check is
    ''' skipped. Only "-1" or "0" is returned in element 0, while element 1 carries the message XML
    ''' from whichever step ran last.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim dsvchl As New DataSet
            Dim strMsgID As String
            Dim IntVald As Integer, strResMsg As String
            Dim strVldRet() As String = New String(2) {}
            Dim strDelRet() As String = New String(2) {}
            Dim strFnlRet() As String = New String(2) {}
            Dim strResult As String = "-1"
            Dim dsVldrtn As New DataSet
            StrCommitFld = "-1"

            'Get the variables from the base class
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            'Get the variables from the XML
            strBrID = ds.Tables(0).Rows(0)("BrId")
            strCusID = ds.Tables(0).Rows(0)("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' The key joins branch and customer with a pipe. For example, "01" and "C9" give
            ' "01|C9". It is also written into TBLCONTROL as ScrMVal so that the serialized
            ' request carries it.
            strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
            strtblName = ds.Tables(0).TableName


            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = strMnuID

            'Creating Display value 
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strErrMsg, _ScrXmlSchema)

            strXml = objTDll.FnDSToXML(ds)

            'Start Transaction
            objtxn.FuncCreateConnection(strUnqID, strConn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)

            ' tranmode1 is set to True once the transaction has begun and back to False after the
            ' commit or rollback. The Finally block therefore rolls back only when an exception
            ' cut the work short.
            tranmode1 = True
            ' "-1" from the approval check sends the record through the child-existence check
            ' before anything is deleted. Any other value goes straight to deleting the queue
            ' entries and the master.
            strResult = objdal.FnCusMstAppChk(strUnqID, strBrID, strCusID)
            If strResult = "-1" Then
                strVldRet = objdal.FnCusChkChildexist(strUnqID, strBrID, strCusID)

                'checking child records
                If strVldRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                If strVldRet(0) <> "-1" Then
                    dsVldrtn = objTDll.FnXMLToDS(strVldRet(1), "")
                    ' Every child error row adds its own VALIDATION message. Element 1 is rebuilt
                    ' on each pass, so after the loop it holds all of the messages.
                    For IntVald = 0 To dsVldrtn.Tables(0).Rows.Count - 1
                        strerrmsg1 = objTDll.FNReadResource(dsVldrtn.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        strResMsg = clsXMLMessage.FnAssgnMsgParam(dsVldrtn.Tables(0).Rows(IntVald)("VALUE"), strerrmsg1)
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, dsVldrtn.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strResMsg, "")
                        strVldRet(0) = "0"
                        strVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Next
                Else
                    ' Queued unauthorized entries are removed before the master row is deleted. If
                    ' their removal fails, FnDelCusMst is skipped and the method reports E001 with
                    ' status "1".
                    strVldRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMnVal, strlang)
                    If strVldRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If strVldRet(0) = "-1" Then
                        strVldRet = objdal.FnDelCusMst(strUnqID, strMnuID, strXml, strOPRTN, strBrID, strCusID, strlang)
                        If strVldRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If strVldRet(0) = "-1" Then
                            strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strVldRet(0) = "-1"
                            strVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        Else
                            strErrMsg = strVldRet(1)
                            strVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                        End If
                    Else
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strVldRet(0) = "1"
                        strVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If
                End If

            Else

                strVldRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMnVal, strlang)
                If strVldRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                'checking approve or unapprove
                If strVldRet(0) = "-1" Then
                    strVldRet = objdal.FnDelCusMst(strUnqID, strMnuID, strXml, strOPRTN, strBrID, strCusID, strlang)
                    If strVldRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If strVldRet(0) = "-1" Then
                        strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strVldRet(0) = "-1"
                        strVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    Else
                        strErrMsg = strVldRet(1)
                        strVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                    End If

                Else
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strVldRet(0) = "1"
                    strVldRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strErrMsg)
                End If
            End If
            'Checking the Commit Flag

            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                tranmode1 = False
                strFnlRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                tranmode1 = False
                strFnlRet(0) = "0"
            End If

            strFnlRet(1) = strVldRet(1)
            Return strFnlRet

        Catch ex As Exception
            Throw
        Finally
            If tranmode1 = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim strParamName As New Collection
            Dim strParamValue As New Collection
            Dim dsRListItem As New DataSet

            strParamName = New Collection
            strParamValue = New Collection

            'Get the variables from the base class
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            'Making default connection as false
            objtxn.FuncCreateConnection(strUnqID, strConn)
            If strPurpose = "LCharge" Then
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            strPrdID = "Manual"
                        Else
                            strPrdID = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdID = "Manual"
                    End If
                End If

                strParamName.Add("@P_PrdID")
                strParamValue.Add(strPrdID)

            End If


            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, strParamValue, strParamName)

            Return objTDll.FnDSToXML(DsObj)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a change on one screen control, named by ctrlname, and returns the updated screen
    ''' XML. TXTConstCode validates the constitution code, CBOCustomerType only refreshes control
    ''' states, and TXTPrdID validates the product and loads its share type and charges. Invalid
    ''' codes add V002 with the field caption. Element 0 is "0" on a validation failure and "-1"
    ''' otherwise.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim Ret(2) As String
            Dim strToken As String
            Dim strConstypeCode As String
            Dim strConstype As String
            Dim strResMsg As String
            Dim dsConstDet As New DataSet
            Dim dsChrgTmp As DataSet, inti As Integer, dsrtnval As DataSet
            dsConstDet = New DataSet
            StrRetLcl(0) = "-1"

            'Getting the base class properties
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            'Getting the values from the xml into the dataset
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strErrMsg, _ScrXmlSchema)
            strBrID = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdID = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strCusID = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")

            strConstypeCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strConn)
            If strConstypeCode <> "" And ctrlname = "TXTConstCode" Then
                StrRetLcl(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strConstypeCode)
                ' An empty lookup result counts as an invalid constitution code, which sends
                ' control to the V002 branch.
                If StrRetLcl(1) = "" Then StrRetLcl(0) = "0"
                If StrRetLcl(0) = "-1" Then
                    dsConstDet = objTDll.FnXMLToDS(StrRetLcl(1), "")

                    If (dsConstDet.Tables(0).Rows(0)("ConstType") = "Individual") Then
                        strToken = "I"
                    Else
                        strToken = "O"
                    End If
                    ' The constitution type is saved in ConstypeHdn so that a later TXTPrdID event
                    ' can pick the token without querying again.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsConstDet.Tables(0).Rows(0)("ConstType")

                    ' FntaskMember must run before Fntask, because it drops and recreates
                    ' TBLOMTASK while Fntask only appends rows. When CustomerType is neither
                    ' value, Fntask appends to whatever TBLOMTASK the request already carried.
                    If (dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member") Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member") Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, , strToken)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strResMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION", strResMsg, "")
                    StrRetLcl(1) = strErrMsg
                    StrRetLcl(0) = "0"
                End If
            End If
            If ctrlname = "CBOCustomerType" Then

                If (dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member") Then
                    FntaskMember(dsRtn, "Mem")
                ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member") Then
                    FntaskMember(dsRtn, "NonMem")
                End If

                ' The customer-type event always uses token I, whatever constitution was chosen
                ' earlier.
                Fntask(dsRtn, , "I")
            End If
            If strPrdID <> "" And ctrlname = "TXTPrdID" Then
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdID)
                If strLclRet(0) = "-1" Then

                    dsrtnval = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                    If dsrtnval.Tables.Count > 0 Then

                        ' The product's member type supplies the repatriation default and the
                        ' share type. ShrType is the value FnSetToDB later turns into the first
                        ' letter of the new customer ID.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsrtnval.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsrtnval.Tables(0).Rows(0)("PrdShrtDesc")
                        If (dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual") Then
                            strToken = "I"
                        Else
                            strToken = "O"
                        End If
                        If (dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member") Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member") Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        ''****** Enable or Disable Control Based on the Shareholder Type *********
                        Fntask(dsRtn, , strToken)

                    End If

                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdID)
                    ' The status string is compared as a number, so "-1" converts to -1. A status
                    ' that cannot be converted to a number throws.
                    If CDbl(strChargeID(0)) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DRW.Item("ChargeId") = DRW.Item("ChargeId") + dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                DRW = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                DRW.Item("ChargeId") = DRW.Item("ChargeId") + dsChrgTmp.Tables(0).Rows(inti)("ChargeID") & "|"
                            End If
                        Next
                    End If
                    StrRetLcl(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strResMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strErrMsg = objXMLMsg.FuncAppendMessage(strErrMsg, "V002", "VALIDATION", strResMsg, "")
                    StrRetLcl(1) = strErrMsg
                    StrRetLcl(0) = "0"
                End If
            End If
            ' Element 1 is always replaced by the full screen XML, which includes the accumulated
            ' messages. The message-only values set in the validation branches do not reach the
            ' caller.
            StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strErrMsg)
            Return StrRetLcl
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnIsNewItemRow As Boolean = False

            blnIsNewItemRow = False
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            ' Mode AM adds rows that keep the constitution code and product editable, in addition
            ' to the rows below.
            If strmode = "AM" Then
                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If

            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    '''\\Control Filling
                    Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                Else
                    '''\\Control Filling
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)
                End If
            Else
                If strCons = "I" Then
                    '''\\Control Filling
                    Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                Else
                    '''\\Control Filling
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Recreates TBLOMTASK with seven string columns and one empty first row, then adds rows for
    ''' the membership and repatriation controls. The table must already exist, because
    ''' Tables.Remove with a name that is not present throws. "Mem" shows the member fields, and
    ''' mode U or H makes them read-only. "NonMem" hides their rows, and any other value adds no
    ''' rows.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnIsNewItemRow As Boolean = False

            Dim NewItemDataRow As DataRow
            Dim col As DataColumnCollection
            Dim strToken As String
            blnIsNewItemRow = False
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")

            NewItemDataRow = ds.Tables("TBLOMTASK").NewRow()
            ' This blank first row stays in the table, because every FnTaskGroup call below
            ' appends a new row after it.
            ds.Tables("TBLOMTASK").Rows.Add(NewItemDataRow)

            col = ds.Tables("TBLOMTASK").Columns
            With col
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            strToken = ""
            If strCusType = "Mem" Then
                strToken = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strToken = "HideMemDet"
            Else
                strToken = ""
            End If
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"

            If strToken = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    ''\\MemDet
                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' When repatriation is "Yes", the landing, leaving, country and constituent
                    ' controls are shown. Otherwise their rows are hidden. The cell must not be
                    ' DBNull, since it is compared as a string.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                    End If
                Else
                    ''\\MemDet
                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                    '\\Read only
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                    End If
                End If
            ElseIf strToken = "HideMemDet" Then
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                '\\Fields
                Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next number of the named sequence, taken from the Value column of row 0. When
    ''' the sequence has no current value, it is initialized first and the next value is taken with
    ''' the prefix and suffix. Otherwise the next value is taken for strlocation.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strval As String
            Dim sNextVal As String
            With objseq
                strval = .GetCurrentValue(strUnqID, Purpose, "")
                If strval = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, CType(1, Int16), CType(1, Int16), "", "", CType(1, String), "", "", "", "", 0)
                    'Creating a sequence number for the Operating Bank type
                    sNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(sNextVal, "").Tables(0).Rows(0)("Value")
                Else
                    'Creating a sequence number for the Operating Bank type
                    sNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(sNextVal, "").Tables(0).Rows(0)("Value")
                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK. When IsNewDataRow is set, VarLoc becomes the
    ''' current row count, so the test always passes and a row is always appended. Otherwise the
    ''' last row is overwritten, which throws when the table has no rows. A flag left at vbNullChar,
    ''' or a focus ID left at vbNullString, is stored as an empty string. For example,
    ''' FnTaskGroup(ds, "X", "y", "n") writes CTLID X, ENABLE y, VISIBLE n, and empty values in the
    ''' other columns.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                Optional ByVal yRnEnable As Char = vbNullChar, _
                                Optional ByVal yRnVisible As Char = vbNullChar, _
                                Optional ByVal yRnReadOnly As Char = vbNullChar, _
                                Optional ByVal yRnRowHide As Char = vbNullChar, _
                                Optional ByVal yRnClearCtl As Char = vbNullChar, _
                                Optional ByVal FocusToCtlID As String = vbNullString, _
                                Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim ItemDataRow As DataRow
            Dim VarLoc As Integer

            VarLoc = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                VarLoc = VarLoc + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= VarLoc Then
                    ItemDataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(ItemDataRow)
                End If
            End If


            dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("CTLID") = CtlID

            If yRnEnable <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("ENABLE") = ""
            End If

            If yRnVisible <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("READONLY") = ""
            End If

            If yRnRowHide <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> vbNullChar Then
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("CLEARCTL") = ""
            End If

            If FocusToCtlID <> vbNullString Then
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(VarLoc).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next sequence value and commits it through SetNextValue. If the reply says Changed
    ''' is not "0", the value returned by that reply is used instead. When the first reply has no
    ''' table or no rows, nothing is returned, so the caller gets Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsInt As New DataSet
            Dim dsOutput As New DataSet
            With objseq
                dsInt = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsInt.Tables.Count > 0 Then
                    If dsInt.Tables(0).Rows.Count > 0 Then
                        Dim strSeqNo1 As String
                        strSeqNo1 = dsInt.Tables(0).Rows(0)("Value")
                        dsOutput = objTDll.FnXMLToDS(.SetNextValue(strUnqID, ((strSeqNo1)), strPurpose, "", strBrID), "")
                        If dsOutput.Tables(0).Rows(0)("Changed") <> "0" Then strSeqNo1 = dsOutput.Tables(0).Rows(0)("Value")
                        Return strSeqNo1
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value without calling SetNextValue. It returns Nothing when the
    ''' reply has no rows.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsInt As New DataSet
            Dim dsOutput As New DataSet
            With objseq
                dsInt = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsInt.Tables(0).Rows.Count > 0 Then
                    Dim strSeqNo1 As String
                    strSeqNo1 = dsInt.Tables(0).Rows(0)("Value")
                    Return strSeqNo1
                End If
            End With
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Stamps approval and audit columns on the ITEMDET table of an address fragment and returns it
    ''' in attribute format. For NC, GC and A, a "0" from FnChkApprv marks the row as approved by
    ''' "Auto". Otherwise NC and GC mark it as sent for editing, while A still marks it approved
    ''' without setting an approver. MC adds only the modification columns. Every tag gets the
    ''' creation columns.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim i1 As Integer, dsAdd As New DataSet, dradd As DataRow, dstbl As New DataTable, rtrval() As String
            Dim strXml As String
            Dim strApprvRet() As String = New String(2) {}
            dsAdd = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strApprvRet = objuna.FnChkApprv(strUnqID, strMnuID)
                If strApprvRet(0) = "0" Then
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strApprvRet = objuna.FnChkApprv(strUnqID, strMnuID)
                If strApprvRet(0) = "0" Then
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsAdd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdd, "CRTDDT", AccessdDt, "ITEMDET")
            strXml = objTDll.FnXMLInAttrFrmt(dsAdd)
            Return strXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets a column on the named table, adding the column when it is missing. TblNumber is a
    ''' string, so it selects a table by name, and the default "0" looks for a table named "0"
    ''' rather than the first table. A new column is filled on every row. An existing column is
    ''' written only on the row given by the inti field, which stays 0. An empty value is never
    ''' written.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intRow As Integer
            If Not (DSet.Tables(TblNumber).Columns.Contains(ItmName)) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If (Not ItmVal = "") Then
                        DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If (Not ItmVal = "") Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Always adds the column to the first table and sets it on row 0. If the column already
    ''' exists, DataColumnCollection.Add throws.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column to the named table only when no column has exactly that name, then writes
    ''' the value to every row. Unlike FnAssignToDS, it updates all rows even when the column
    ''' already exists. An empty value leaves the rows as they were.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim isExist As Boolean = False
        Try
            Dim inti As Integer
            For inti = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(inti).ColumnName = strItmName Then
                    isExist = True
                    Exit For
                End If
            Next

            If isExist = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For inti = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If (Not strItmVal = "") Then
                    DSet.Tables(StrTblNum).Rows(inti).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
End Namespace
