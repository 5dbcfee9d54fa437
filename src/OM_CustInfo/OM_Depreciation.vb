' Serves one depreciation screen on the server side. The record-handling entry points take the
' screen's XML message and split it into the shared event collection ColnEntVar and the dataset
' dsRtn. They call data-access, pending-record and posting helpers over a database connection
' keyed by strUnqID, then return a three-element string array: element 0 is "-1" on success or "0"
' on failure, and element 1 is the screen XML rebuilt with the messages gathered in strerrmsg.
' FnAssgnEvToStr fills the connection string, operation tag, language, menu and strUnqID fields,
' so callers that rely on it run it before opening the connection. Fntask, FntaskMember and
' FnTaskGroup build a TBLOMTASK table of per-control flags, and most working values live in
' instance fields that stay set between calls on one instance.
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.CUS.DAL
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config

Namespace OM_CustInfo
''' <summary>
''' Holds no per-call locals for most of its state: the Dim fields below are reassigned by each
''' entry point and read by the helpers it calls, so a helper sees whatever the last entry point on
''' the same instance stored.
''' </summary>
Public Class OM_Depreciation

    ''' <summary>
    ''' Supplies the connection string through GetCnStr inside FnAssgnEvToStr; FnDeleteFrmDB reads
    ''' the same value through objBConfg instead.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config
    Dim strUsrID As String
    Dim strLogDtTime As String
    Dim objBL As New ClsBL_Purchase
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Data-layer object behind the profit check, the approval, the fetches, the view, the delete
    ''' and the description lookups; each of its calls receives strUnqID so it runs on the
    ''' connection opened for that key.
    ''' </summary>
    Dim objdal As New clsDAL_Depreciation
    Dim objdalcom As New clsDAL_CusComFunctions
    Dim ObjWELNONO As New clsWELNONO
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    Dim objtxn As New DAComCon
    Dim objsys As New clsWELNONO
    Dim objBSyGen As New clsWELNONOGEN
    ''' <summary>
    ''' Sequence creator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; each call returns XML
    ''' whose first table's first row carries the number in a Value column.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' objuna inserts, updates, checks and deletes pending (unauthorized) records in FnSetToDB,
    ''' FnDeleteFrmDB and FnAssignAddsToDS, while objUnAuth reads them back by key in FnFetchFrmDB.
    ''' </summary>
    Dim objuna As New TTUnAuthorized
    Dim objBSGen As New clsWELNONOGEN
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Runs the posting step of the approval branch in FnSetToDB after the data-layer approval
    ''' returns "-1".
    ''' </summary>
    Dim ObjAutoRen As New clsAutoRenewal
    Dim objUnAuth As New TTUnAuthorized
    Dim objBConfg As New CBS_Config
    Dim objTTDepr As New StrManip

    ''' <summary>
    ''' Event collection filled by FuncGetXMLString from the screen XML and read with
    ''' FnRtnEntColValue under "ev" keys such as evUsrId and evOprtnTag; FuncSetXMLString writes it
    ''' back into every returned XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Private _ParentMnuId As String
    ''' <summary>
    ''' Passed to every FuncGetXMLString call, so the ScrXmlSchema property has to be set before any
    ''' entry point parses its input.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String
    Dim StrBrId As String
    Dim strchecksum As String
    ''' <summary>
    ''' Decides the outcome of the Finally block in FnSetToDB: "-1" commits and anything else rolls
    ''' back.
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    'Txn Management Input Fields
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Key for the connection and transaction held by objtxn; FnAssgnEvToStr builds it from user,
    ''' menu and date-time with spaces removed, and FnDeleteFrmDB builds its own from the same parts
    ''' without removing spaces.
    ''' </summary>
    Dim strUnqID As String
    Dim Strpurpose As String
    ''' <summary>
    ''' Record key stored with pending records. FnSetToDB builds it as BrId|PrdID|AcctID, so values
    ''' 01, FA and 1001 give "01|FA|1001", while FnFetchFrmDB joins the same parts with no
    ''' separator, giving "01FA1001".
    ''' </summary>
    Dim strScrMnVal As String
    Dim strMsgID As String
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String
    Dim StrDispFld As String
    Dim strSellerCode As String
    Dim StrName As String
    Dim StrAccountId As String
    Dim AccountID As String
    Dim StrGuranteePeriod As String
    Dim StrDateofinstall As String
    Dim StrGLHeadId As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean


    ''' <summary>
    ''' Main dataset rebuilt from the screen XML on each call; table 0 is the screen's main table,
    ''' and TBLCONTROL and TBLCONTROLDEF are read by name.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef As New DataSet
    Dim dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet


    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' VB array bounds are inclusive, so each of these holds three elements (0 to 2); the code uses
    ''' element 0 as the status flag and element 1 as the XML payload.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2), RetDesc(2) As String
    Dim strLclRet(2), strLclRet1(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String

    ''' <summary>
    ''' Prepares the first screen: the XML is parsed twice, once into the local DETAIL dataset
    ''' through FnAssgnEvToStr, which sets the shared event fields, and once into dsRtn, whose
    ''' branch is then filled from the event data.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim DSst As New DataSet
            Dim RetVal(2) As String
            DSst.DataSetName = "DETAIL"
            ' Run for its side effects on the shared fields; DSst itself is not used again.
            FnAssgnEvToStr(strXml, ColnEntVar, DSst)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Copies the session's branch into the first row of table 0, so table 0 must already
            ' have a row and a BrId column or this line raises an exception.
            dsRtn.Tables(0).Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

            RetVal(0) = "-1"
            ' Serializes the event collection and dsRtn back into one XML string together with
            ' whatever is in strerrmsg.
            RetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return RetVal
        Catch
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
    ''' Parses strXML into DS and into the shared ColnEntVar (callers pass that same field as Coln),
    ''' then copies the connection string and the menu, user, date-time, language, operation, branch
    ''' and screen values into fields for later use.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            ' Example: user ADMIN, menu MNU12 and date-time "T 1" give "ADMINMNU12T 1" before the
            ' next line strips spaces to "ADMINMNU12T1".
            strUnqID = strCrtdBy & StrMnuId + strCrtdDtTime
            ' Removing blanks keeps the key free of spaces, so the same request always maps to the
            ' same connection entry in objtxn.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Handles the save actions chosen by the operation tag in strOPRTN: NC or GC queues a pending
    ''' record after a check, MC rewrites a pending record, R and A call data-layer routines and
    ''' then commit or roll back. The Finally block always settles the transaction and closes the
    ''' connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        Try
            Dim strAuth(2) As String
            Dim dsCltr As New DataSet
            Dim dsLoan As New DataSet
            Dim dsIssua As New DataSet
            Dim DsMem As New DataSet
            Dim strLocid As String
            Dim strLogDate As String
            Dim straudtby As String
            Dim straudtdt As String
            Dim strAcctId As String
            Dim StrFromDt As String
            Dim strToDate As String
            Dim strDepToDate As String
            Dim strCustSerialNo, strMemberNo, strTransID, strFullName, strCustStatus, strBrtyp, strstaftyp, strcuy As String
            Dim strdatercvd, strdatecmptd, strAnprecvd, stragpnrn, stroprvdby, stroadtedt, stroostdt, stroWhority As String
            Dim strdtlstrev, stratype As String

            strLocid = "0"
            ' Reset on every call because the field keeps the previous call's value and the
            ' Finally block reads it.
            StrCommitFld = "-1"
            ' FnAssgnEvToStr must run first because it sets strUnqID, strconn and strOPRTN, which
            ' every branch below uses.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Each of these assignments takes a column of the first row of table 0; a DBNull value
            ' cannot convert to String, so a missing value raises an exception before the
            ' connection is opened.
            StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLogDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            straudtby = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            straudtdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")

            strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
            strAcctId = dsRtn.Tables(0).Rows(0)("AcctID")
            StrFromDt = dsRtn.Tables(0).Rows(0)("FromDt")
            strToDate = dsRtn.Tables(0).Rows(0)("ToDate")
            StrAccountId = dsRtn.Tables(0).Rows(0)("AcctID")
            strDepToDate = dsRtn.Tables(0).Rows(0)("ToDate")
            ' Replaces the evLogDt value taken above, so the approval and posting calls below
            ' receive the screen's ToDate as their date argument.
            straudtdt = dsRtn.Tables(0).Rows(0)("ToDate")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Same key format as the pending records read by FnFetchFrmDB and deleted by
            ' FnDelUnAuthRecs; with BrId 01, PrdID FA and AcctID 1001 it is "01|FA|1001".
            strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("AcctID")
            strTblName = dsRtn.Tables(0).TableName

            ' Account ID kept as the display value stored with the pending record.
            StrDispFld = dsRtn.Tables(0).Rows(0)("AcctID")

            ' Opens the connection registered under strUnqID; the objtxn, objdal and objuna calls
            ' below find it through that key.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' NC and GC both queue a new pending record under a ReadCommitted transaction begun on
            ' the same key.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, objtxn.UdtTransactionLevel.ReadCommitted) 'txn began
                Dim strAuthPers As String
                strAuthPers = "Y"

                ' The check's message is kept in strerrmsg. Only a "-1" result lets the change be
                ' queued: an unauthorized record is inserted. Any other result sets
                ' StrCommitFld to "0", so the Finally block rolls back everything done in this
                ' branch.
                strLclRet = objdal.FnFAMProfitExists1(strUnqID, strXml, StrBrId, strPrdId, strAcctId, StrFromDt, strToDate)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                    strerrmsg = strLclRet(1)
                Else
                    StrCommitFld = "-1"
                    strerrmsg = strLclRet(1)
                End If
                If StrCommitFld = "-1" Then
                    ' Stores the full request XML as a pending record under the menu and record
                    ' key, with the operating branch, display value, creator and time.
                    strAuth = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strXml)
                    ' The screen dataset is turned into XML so FnUpdateUnAuth below can attach it
                    ' to the pending record.
                    strScrChangXML = objTDll.FnDSToXML(dsRtn)
                    ' This runs only when the check passed and stores the current screen as XML on
                    ' the pending record. Its result array is what the method returns at the end, with
                    ' element 1 replaced by the screen XML.
                    strLclRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                    ' A failure in either the insert or the update marks the result "0" and
                    ' replaces the check's message with the E001 resource text in the user's
                    ' language; StrCommitFld "0" makes the Finally block roll back both writes.
                    If strAuth(0) <> "-1" Or strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If
                End If

            ElseIf strOPRTN = "MC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strScrChangXML = objTDll.FnDSToXML(dsRtn)

                ' Replaces the screen XML held on the existing pending record for this menu and
                ' key with the current screen.
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                ' Any result other than "-1" appends E001, marks the returned status "0" and rolls
                ' back; the method then returns through the common tail at the end.
                If StrRet(0) <> "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strLclRet(0) = "0"
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else

                    strAuth(0) = "0"
                    ' On success the P001 message in the user's language is appended and the
                    ' change is committed here.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    strLclRet(0) = "-1"
                    objtxn.FuncCommitTransaction(strUnqID)

                End If

            ElseIf strOPRTN = "R" Then

                Dim strReport As String
                ' The screen is serialized here, but the call below receives the raw request XML
                ' instead.
                strReport = objTDll.FnDSToXML(dsRtn)

                strLclRet = objdal.FuncFAM_sPurchaseAPP1(strUnqID, strXml, StrBrId, strPrdId, StrAccountId, strCustSerialNo, strMemberNo, strTransID, strFullName, strCustStatus, strBrtyp, strstaftyp, strcuy, strdatercvd, strdatecmptd, strAnprecvd, stragpnrn, stroprvdby, stroadtedt, stroostdt, stroWhority, AllowOverride, strdtlstrev, stratype, strOPRTN, "")

                ' Only a status of exactly "0" counts as failure here; any other value takes the
                ' success path.
                If strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    ' The result of this update replaces strLclRet, but this branch returns
                    ' StrRet, so the update's status does not change the outcome.
                    strLclRet = objdal.FuncFAM_sUnauthUpd(strUnqID, strScrMnVal, StrMnuId, StrDispFld)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                ' This branch returns early with its own array; the Finally block still runs after
                ' the Return.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then

                Dim strReport As String
                strReport = objTDll.FnDSToXML(dsRtn)

                ' This local objuna hides the field of the same name, so FnDelUnAuthRecs below
                ' runs on a fresh TTDeveloper-free instance created here.
                Dim objuna As New TTUnAuthorized
                Dim dsAprv As New DataSet
                Dim ObjstrDll As New StrManip
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, objtxn.UdtTransactionLevel.ReadCommitted) 'txn began

                ' A result other than "-1" skips posting, sets StrCommitFld to "0" and falls
                ' through to the common return.
                ' That return sends back this call's result array with the screen XML in element
                ' 1.
                strLclRet = objdal.FuncFAM_sDeprectionAPP(strUnqID, strXml, StrBrId, strPrdId, StrAccountId, straudtdt, StrFromDt, strDepToDate)

                If strLclRet(0) = "-1" Then
                    ' Posts using the user ID in straudtby and the ToDate value in straudtdt; the
                    ' returned array replaces the approval result.
                    strLclRet = ObjAutoRen.FnFAMPostingDEP(strUnqID, straudtby, straudtdt, StrBrId, strXml, AllowOverride, Nothing)
                    ' As in the R branch, only "0" is failure; on failure E001 is appended and the
                    ' transaction rolled back.
                    If strLclRet(0) = "0" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        ' On success the pending records for this menu and key are deleted and
                        ' P003 is appended before committing; the delete's status is not checked.
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' Element 1 becomes the rebuilt screen XML before the early return.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                Else
                    StrCommitFld = "0"
                End If

            End If

            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            ' Common tail for NC, GC, MC and a failed approval: element 0 keeps the last status
            ' set above, and element 1 is replaced by the rebuilt screen XML with the accumulated
            ' messages.
            strLclRet(1) = (objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
            Return strLclRet

        Catch ex As Exception
            ' Setting "0" before rethrowing makes the Finally block roll back instead of commit.
            StrCommitFld = "0"
            Throw
        Finally
            ' This runs after every exit from FnSetToDB, including the early returns and whatever
            ' a branch already did. It commits while StrCommitFld is still "-1" and rolls back
            ' otherwise, then closes the connection keyed by strUnqID. StrCommitFld starts at
            ' "-1"; a failed NC or GC check, a failed approval or an exception sets it to "0".
            If StrCommitFld = "-1" Then

                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Asks the data layer whether child records block approval, using the branch from TBLCONTROL,
    ''' the product and account from CUS_tShrAcctMst, and the evBusnsDt business date. The outcome
    ''' reaches the caller only through the ByRef strLclRet array and the shared strerrmsg field.
    ''' </summary>
    Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim strLocldata As DataSet
            Dim intVCnt As Integer
            Dim intVars As Integer
            Dim strDate As String
            Dim strCusId As String
            Dim strmsgReturn() As String
            Dim strMsg As String
            strmsgReturn = New String(2) {}
            strDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            ' Needs TBLCONTROL and CUS_tShrAcctMst in ds, each with at least one row, or these
            ' lookups raise an exception.
            StrBrId = ds.Tables("TBLCONTROL").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strCusId = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")


            strmsgReturn = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strCusId, strDate)

            ' A failure already passed in by the caller keeps its message as the base that the
            ' loop below appends to.
            If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)
            strLocldata = New DataSet
            ' A "0" result carries, in element 1, XML with one row per problem, each holding an
            ' ERRORNO and a VALUE.
            If strmsgReturn(0) = "0" Then
                strLocldata = objTDll.FnXMLToDS(strmsgReturn(1), "")
                ' With no rows the upper bound is -1, so the loop does not run and strLclRet is
                ' left as the caller passed it.
                intVCnt = strLocldata.Tables(0).Rows.Count - 1
                For intVars = 0 To intVCnt
                    strLclRet(0) = (strmsgReturn(0))
                    strerrmsg1 = objTDll.FNReadResource(strLocldata.Tables(0).Rows(intVars)("ERRORNO"), strlang, "MSG")
                    ' The row's VALUE is filled into the resource text for its ERRORNO, read in
                    ' the user's language, before the message is appended; strLclRet then carries
                    ' status "0" and the whole message.
                    strMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strLocldata.Tables(0).Rows(intVars)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strLocldata.Tables(0).Rows(intVars)("ERRORNO"), "ERROR", strMsg, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As Exception
            Throw

        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to the operation tag. M and U look for a pending copy of
    ''' the record and return that copy's stored screen XML, N fills the from-date, and V loads the
    ''' approved dates. A connection is opened but no transaction is begun here, and the Finally
    ''' block closes the connection on every exit.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strScrID As String
            Dim StrDateTime As String
            Dim StrCrtdDateTime As String
            Dim StrAcctID As String
            Dim StrTodate1 As String
            Dim strRetXml As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' mode and the strOPRTN field set by FnAssgnEvToStr come from the same evOprtnTag
            ' value; the branches below test strOPRTN.
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrDateTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrCrtdDateTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

            ' Unlike FnSetToDB, the key fields are read from TBLCONTROL rather than from table 0.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BrId")
            strPrdId = dsRtn.Tables("TBLCONTROL").Rows(0)("PrdID")
            StrAcctID = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID")


            StrTodate1 = dsRtn.Tables("TBLCONTROL").Rows(0)("Todate")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Joined without separators, so BrId 01, PrdID FA and AcctID 1001 give "01FA1001".
            strScrMnVal = StrBrId & strPrdId & StrAcctID
            strTblName = dsRtn.Tables(0).TableName


            StrDispFld = dsRtn.Tables(0).Rows(0)("AcctId")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim RetUnAuth() As String
            Dim strUniqueID As String

            If strOPRTN = "M" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' A "0" status stops the modify with a fixed P020 message; otherwise element 1
                ' holds XML whose table named "table" carries the pending record's PK_ID.
                StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                If StrRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = ("<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Modification Not Allowed</MSGVALUE></Process></ERRMSG>")
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                strUniqueID = dsAdd.Tables("table").Rows(0)("PK_ID")
                ' Fetches the pending record by the PK_ID just looked up.
                RetUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strUniqueID)
                Dim DsGetunauth As New DataSet
                If RetUnAuth(0) = "-1" Then

                    ' The pending record is nested: its XML parses to a table whose first cell
                    ' holds the saved screen XML, which is parsed a second time and returned in
                    ' place of the incoming screen.
                    dsRtn = objTTDepr.FnXMLToDS(RetUnAuth(1))
                    DsGetunauth = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                    strRetXml = objXMLMsg.FuncSetXMLString(ColnEntVar, DsGetunauth, strerrmsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strRetXml
                    Return StrRet
                End If
                ' No pending record found: V017 is appended, status "0", and the incoming screen
                ' is returned through the common tail.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                StrRet(0) = "0"


            ElseIf strOPRTN = "N" Then
                ' On "-1" the first row's Column1 value becomes the screen's FromDt. StrRet(0) is
                ' "-1" after this branch whether or not the fetch succeeded, and on failure FromDt
                ' is left as sent.
                strLclRet = objdal.FnFetchBasic(strUnqID, StrBrId, strPrdId, StrAcctID)
                If strLclRet(0) = "-1" Then
                    Dim Dssrv As New DataSet
                    Dim dss As New DataSet
                    Dim DsUNAuth As New DataSet
                    DsUNAuth = objTDll.FnXMLToDS(strLclRet(1))
                    Dim dsUNAuth1 As New DataSet
                    Dim objXML As New StrManip
                    dsUNAuth1 = (objXML.FnXMLToDS(strLclRet(1)))
                    dsUNAuth1.Tables(0).TableName = "ITEMDET"
                    dsRtn.Tables("TBLCONTROL").Rows(0)("FromDt") = dsUNAuth1.Tables(0).Rows(0)("Column1")
                End If
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet(0) = "-1"

            ElseIf strOPRTN = "U" Then
                Dim Ret1() As String
                Dim strUniqueID1 As String
                ' The key for the pending record comes straight from HDU_PK_ID in TBLCONTROLDEF
                ' instead of a data-layer lookup as in the M branch.
                strUniqueID1 = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                Ret1 = objUnAuth.FnGETUnAuth(strUnqID, strUniqueID1)
                Dim DsGetunauth As New DataSet

                If Ret1(0) = "-1" Then

                    dsRtn = objTTDepr.FnXMLToDS(Ret1(1))
                    DsGetunauth = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                    strRetXml = objXMLMsg.FuncSetXMLString(ColnEntVar, DsGetunauth, strerrmsg)
                    StrRet(0) = "-1"
                    StrRet(1) = strRetXml
                    Return StrRet
                End If


                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                StrRet(0) = "0"

            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                Ret(0) = "2"
                'An additional check takes place for view case
                If Ret(0) = "0" Then
                    StrRet(0) = Ret(0)
                    StrRet(1) = Ret(1)
                    Return StrRet
                End If

                ' A "0" status returns at once with a fixed P020 message; otherwise the first
                ' returned row supplies the dates.
                StrRet = objdal.FuncFAM_sSELPurchaseView(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                If StrRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = ("<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UnApprove record Cannot Be Viewed</MSGVALUE></Process></ERRMSG>")
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If

                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                ' The returned column for the end date is named Todt and is written into the
                ' screen's ToDate column.
                dsRtn.Tables("TBLCONTROL").Rows(0)("FromDt") = dsAdd.Tables(0).Rows(0)("FromDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ToDate") = dsAdd.Tables(0).Rows(0)("Todt")
                StrRet(0) = "-1"
            Else

                ' Any tag other than M, N, U or V returns status "0" with the P019 message.
                StrRet(0) = "0"

                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

            End If
            ' Sets evTaskName to "ChkLstBoxLoad" in the event collection so the returned XML
            ' carries it; the early returns above skip this step.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Removes a record and its pending copies. Unlike the other entry points it does not call
    ''' FnAssgnEvToStr: it reads the event values itself and builds its own strUnqID and connection
    ''' string.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrFromDt As String
            Dim StrRet(2) As String
            Dim strScrMVal As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrFromDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            ' Built with & and without stripping spaces, so this key can differ from the one
            ' FnAssgnEvToStr builds for the same request.
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            ' This local strScrMVal hides the field of the same name and has the BrId|PrdID|AcctID
            ' form used for pending records.
            strScrMVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("AcctID")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim strTblName As String = "INT_tAcctMst"

            StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")


            ' Deletes using branch and product from table 0 and the pipe-separated key.
            strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, strPrdId, strScrMVal)
            If strLclRet(0) = "-1" Then
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                ' Deletes the pending records stored under this menu and key, then appends P002
                ' and commits.
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMVal, strlang)
                StrRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If

            ' Element 1 carries the rebuilt screen with either the E001 or the P002 message
            ' appended.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Looks up descriptions through FnGetDesc for the branch and seller code held in fields. On a
    ''' "-1" result it copies the branch name and seller code from the first returned row into the
    ''' DBrID and DSellerCode description columns of ds.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim DsResponse As New DataSet
            Dim dsReturnValue() As String = objdal.FnGetDesc(strUnqID, StrBrId, strSellerCode)
            If dsReturnValue(0) = "-1" Then
                DsResponse = objTheDll.FnXMLToDS(dsReturnValue(1))
                ' Both description columns are added together, so checking for DBrID alone stands
                ' for both.
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

                End If
                ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = DsResponse.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = DsResponse.Tables(0).Rows(0)("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Coln As New Collection
            Dim paramvalue As New Collection
            Dim strValue As String
            Dim DsChrg As New DataSet

            ' Parsing sets strUnqID and strconn, which the connection below needs.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then

                ' When the column is absent, strPrdId keeps whatever value an earlier call left in
                ' the field.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then

                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                            ' "Manual" is sent as the product when the first row's PrdID is DBNull
                            ' or the table has no rows.
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Names in Coln and values in paramvalue pair up by position, so each Add here
                ' must be matched by one in the other collection.
                Coln.Add("@P_PrdID")
                paramvalue.Add(strPrdId)
            End If
            ' Initializes the component before the list query runs on the connection keyed by
            ' strUnqID.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, paramvalue, Coln)
            strValue = objTDll.FnDSToXML(DsObj)
            FnRtnListItem = strValue
        Catch ex As Exception

            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Recomputes the guarantee expiry date from DateOfInstall and GuranteePeriod in TBLCONTROL.
    ''' The data layer returns GuranteeExpDate, which is written back into the screen, and the
    ''' result is returned as a three-element array whose element 0 is the data layer's status.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try

            Dim strRetVal(2) As String
            Dim dsCIF As New DataSet
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)


            StrDateofinstall = dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInstall")
            StrGuranteePeriod = dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteePeriod")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The date arithmetic happens in the data layer; its element 1 must parse to a table
            ' with a GuranteeExpDate column in its first row.
            strLclRet = objdal.FnGetDescFld1(strUnqID, StrDateofinstall, StrGuranteePeriod)
            Dim ds1 As DataSet
            ds1 = objTDll.FnXMLToDS(strLclRet(1))
            dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteeExpDate") = ds1.Tables(0).Rows(0)("GuranteeExpDate")
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception

            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row for each of 17 controls, choosing their flags from the mode and
    ''' strCons. It writes into an existing TBLOMTASK table, such as the one FntaskMember builds,
    ''' because it does not create the table itself.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim bAddNewDTRow As Boolean = False
            ' U and H are both treated as read-only. For example, strmode "H" with strCons "I"
            ' takes the read-only branch below.
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"
            ' In AM mode the constant-code and product fields are appended first as enabled,
            ' visible and read-only, in addition to the rows added below.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
            End If
            ' The four branches below set ENABLE, VISIBLE, READONLY and ROWHIDE as follows:
            ' editable with "I" gives y,y,n,n; editable with any other strCons gives n,n,n,y;
            ' read-only with "I" gives n,y,y,n; read-only with any other strCons gives n,n,y,y.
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
    ''' Rebuilds TBLOMTASK and fills it with the member-detail controls' states for a Mem or NonMem
    ''' customer type. Any other type leaves the table with only its blank first row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try

            'Setting and Initializing Task DataTable
            Dim bAddNewDTRow As Boolean = False
            Dim dt As DataColumnCollection
            Dim dr As DataRow

            ' DataTableCollection.Remove by name raises an exception when the table is absent, so
            ' ds must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' A blank row is added first. FnTaskGroup then appends each control after it: with one
            ' row, iRow becomes 1, a new row is added, and the first control lands in row 1 while
            ' row 0 stays empty.
            dr = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            dt = ds.Tables("TBLOMTASK").Columns
            With dt
                ' These seven string columns match the column names FnTaskGroup writes.
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            'Task Logic Starts
            Dim strMemDet As String
            strMemDet = ""
            If strCusType = "Mem" Then
                strMemDet = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strMemDet = "HideMemDet"
            Else
                strMemDet = ""

            End If
            ' U and H are treated as read-only, as in Fntask.
            If strmode = "U" Then strmode = "ReadOnly"
            If strmode = "H" Then strmode = "ReadOnly"

            If strMemDet = "ShowMemDet" Then



                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' The repatriation fields depend on WhetherRepatriate in the first row of
                    ' CUS_tShrAcctMst, so that table needs at least one row in this branch.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                    Else
                        ' Without repatriation the landing, leaving and country fields are hidden
                        ' with ROWHIDE "y".
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                    End If

                Else
                    ' Editable mode sets ENABLE "y" with the same visibility rules as the
                    ' read-only branch above.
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
            ElseIf strMemDet = "HideMemDet" Then
                ' NonMem hides the member fields with ROWHIDE "y" whatever the mode; the account
                ' ID label and the repatriation choice are also marked read-only.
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
    ''' Must be set before any entry point runs, because every FuncGetXMLString call receives this
    ''' value.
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
    ''' Copied onto objBL in several branches of FnSetToDB and FnFetchFrmDB.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption

        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value

        End Set

    End Property
    ''' <summary>
    ''' Returns the next sequence number for Purpose. When no current value exists, the sequence is
    ''' first initialized with 1 and 1 and then advanced with the prefix and suffix; otherwise it is
    ''' advanced with strlocation as the third argument. Both paths return the Value column of the
    ''' first row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        Try
            Dim strSeqNo As String
            Dim strNextNo As String
            With objseq
                strSeqNo = .GetCurrentValue(strUnqID, Purpose)

                ' An empty current value marks a sequence not yet set up, so only this first-time
                ' path uses strPrefx and strSuffx.
                If strSeqNo = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, )
                    strNextNo = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    FnSeqNoGen = (objTDll.FnXMLToDS(strNextNo)).Tables(0).Rows(0)("Value")
                Else
                    strNextNo = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = (objTDll.FnXMLToDS(strNextNo)).Tables(0).Rows(0)("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow True, it writes to a new row
    ''' appended after the last one; with False, it overwrites the last row, so an empty table with
    ''' False raises an index error.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim iRow As Integer
            Dim drSTP As DataRow

            iRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                iRow = iRow + 1
                ' Adds a row only when the target index is past the end. For example, with 3 rows
                ' iRow becomes 3, 3 <= 3 holds, and row 3 is created.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= iRow Then
                    drSTP = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drSTP)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(iRow).Item("CTLID") = CtlID

            ' An omitted Char argument is Nothing, which for Char is the zero character, so an
            ' omitted flag is stored as "" while "y" or "n" is stored as given.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("CLEARCTL") = ""
            End If

            ' A string compared with Nothing in VB treats Nothing as "", so both an omitted and an
            ' empty FocusToCtlID store "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(iRow).Item("FOCUSTOCTRL") = ""
            End If

        Catch
            Throw
        End Try
    End Function

    'Private Methods
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Advances the sequence for strPurpose at strBrID and stores the value back with
        ' SetNextValue. If the store reports Changed other than "0", the returned Value is used
        ' instead. For example, next value 105 with Changed "1" and Value 106 gives 106, while
        ' Changed "0" keeps 105.
        Try
            Dim DsNext As DataSet
            Dim DsValueNext As DataSet
            Dim strValueNext As String
            DsNext = New DataSet
            DsValueNext = New DataSet

            With objseq
                DsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If DsNext.Tables.Count > 0 Then
                    If DsNext.Tables(0).Rows.Count > 0 Then
                        strValueNext = DsNext.Tables(0).Rows(0)("Value")
                        DsValueNext = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strValueNext, strPurpose, "", strBrID))
                        If DsValueNext.Tables(0).Rows(0)("Changed") <> "0" Then
                            strValueNext = DsValueNext.Tables(0).Rows(0)("Value")
                        End If
                        FnSetAutoNum = strValueNext
                        ' When the first XML has no table or no rows, the function ends without
                        ' assigning a result, so it returns Nothing.
                        Exit Function
                    End If
                End If

            End With
        Catch
            Throw
        Finally
        End Try
    End Function
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrId As String)

        ' Reads the next value for the purpose and branch without calling SetNextValue. Tables(0)
        ' is read without a count check, so the returned XML must contain at least one table; with
        ' no rows the result is Nothing.
        Try
            Dim DsNext As DataSet
            Dim Dsvalue As DataSet
            Dim Value As String

            DsNext = New DataSet
            Dsvalue = New DataSet

            With objseq

                DsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrId))
                If DsNext.Tables(0).Rows.Count > 0 Then
                    Value = DsNext.Tables(0).Rows(0)("Value")
                    FnGetAutoNum = Value
                    Exit Function
                End If
            End With
        Catch
            Throw
        Finally

        End Try


    End Function

    ''' <summary>
    ''' Sets audit and approval columns in the ITEMDET table of an address XML and returns it in
    ''' attribute format. NC and GC, and A, check through FnChkApprv whether approval is needed for
    ''' the menu, MC stamps only the modifier, and every operation gets CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsXml As DataSet
            Dim dtXml As New DataTable
            dsXml = New DataSet
            Dim StrChkApp() As String = New String(2) {}

            dsXml = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' A "0" from FnChkApprv marks the record approved by "Auto" at AccessdDt; any
                ' other result leaves it unapproved and flagged for editing.
                StrChkApp = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrChkApp(0) = "0" Then
                    Call FnAssignToDS(dsXml, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsXml, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsXml, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsXml, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsXml, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values still add the column when it is missing, but FnAssignToDS
                    ' writes no value for "", so those cells stay DBNull.
                    Call FnAssignToDS(dsXml, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(dsXml, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(dsXml, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(dsXml, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(dsXml, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                Call FnAssignToDS(dsXml, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsXml, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsXml, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                Call FnAssignToDS(dsXml, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsXml, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                StrChkApp = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrChkApp(0) = "0" Then
                    Call FnAssignToDS(dsXml, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(dsXml, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(dsXml, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsXml, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsXml, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' In this branch a non-"0" check still marks the record approved, but no
                    ' approver or approval date is written.
                    Call FnAssignToDS(dsXml, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(dsXml, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(dsXml, "SENDTOEDIT", "N", "ITEMDET")
                End If

                Call FnAssignToDS(dsXml, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(dsXml, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(dsXml, "SUBID", SubID, "ITEMDET")
            End If
            Call FnAssignToDS(dsXml, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(dsXml, "CRTDDT", AccessdDt, "ITEMDET")
            FnAssignAddsToDS = objTDll.FnXMLInAttrFrmt(dsXml)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets ItmName in table TblNumber. Because TblNumber is a String, Tables(TblNumber) finds the
    ''' table by name, so callers pass a name such as ITEMDET. A new column is filled on every row;
    ''' an existing column is written only on the row at index inti, and an empty ItmVal writes
    ''' nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intRow As Integer
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If ItmVal <> "" Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds ItmName to table 0 and sets it on row 0; DataColumnCollection.Add raises a
    ''' duplicate-name exception if the column already exists, and row 0 must exist.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception

            Throw

        Finally

        End Try
    End Function
    ''' <summary>
    ''' Like FnAssignToDS, but finds the column by an exact, case-sensitive name scan, adds it when
    ''' missing, and then writes a non-empty value to every row whether the column was new or not.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim IntColIdx As Integer
        Dim strTmp As Boolean = False
        Try
            For IntColIdx = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(IntColIdx).ColumnName = strItmName Then

                    strTmp = True
                    Exit For

                End If
            Next
            If Not strTmp Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For IntColIdx = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(IntColIdx).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally

        End Try

    End Function
End Class
End Namespace
