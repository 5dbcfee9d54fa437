Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports BL_SalaryAccountLink
Imports System.Data
Imports System.Data.SqlClient
Imports System
Imports System.Math
Imports WELNONO.DAL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports System.io.file
Imports System.Web
Imports System.Web.UI.WebControls
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_Reports
Imports WELNONO.OM_Reports


Namespace OM_CustInfo
''' <summary>
''' Serves a screen that links an employee to a salary account, keyed by branch, employee and
''' account type. Each public entry point parses the request XML into the shared ds and ColnEntVar
''' fields and builds a connection key. It returns a two-slot array: slot 0 is a status, where every
''' commit check treats "-1" as success, and slot 1 is the response XML. Request state lives in
''' instance fields, so two overlapping calls on one instance would overwrite each other's values.
''' </summary>
Public Class OM_SalaryAccountLink

    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New BL_SalaryAccountLink
    ''' <summary>
    ''' Data access for account amounts, account existence, insurance details, group lookup and the
    ''' final update after approval.
    ''' </summary>
    Private objdal As New DAL_SalaryAccountLink
    Private ObjWELNONO As New clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objthedll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Queue of pending (unauthorised) copies. Calls insert, fetch, approve, reject and delete rows
    ''' addressed by screen or menu id plus the strScrMnVal key.
    ''' </summary>
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Like objDATxn, calls on this object name their connection and transaction by the struniqueid
    ''' string instead of holding a handle, so the key must stay the same from create to close.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence source used by FuncGenAcctID, FuncGenCode and FuncGenCodeChk.
    ''' </summary>
    Private objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator

    ''' <summary>
    ''' Operation tag from evOprtnTag. It picks the branch in FnSetToDB and FnDeleteFrmDB.
    ''' </summary>
    Private mode As String
    Private strerrmsg As String
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String
    Private strconn As String
    Private passval As String
    Private StrRet(2) As String
    Private StrLRet(2) As String
    ''' <summary>
    ''' FnReject writes its result into this shared field, and FnSetToDB reads it after the call to
    ''' choose commit or rollback. FnInitPage and FnApprove declare locals of the same name, which
    ''' hide it.
    ''' </summary>
    Private StrLclRet(2) As String
    Private strScreen As String
    Private strCrtdBy As String
    Private strCrtdDt As String
    ''' <summary>
    ''' Connection key built by each entry point from menu id, user id and request timestamp, with
    ''' spaces removed.
    ''' </summary>
    Private struniqueid As String
    Private strMnuid As String
    ''' <summary>
    ''' Pending-record key in the form BranchID|EmployeeID|AccountType, for example "B1|E7|T2".
    ''' FnApprove and FnDeleteFrmDB rebuild the same format, so all three must keep the same field
    ''' order.
    ''' </summary>
    Private strScrMnVal As String
    Private strTblName As String
    Private strlang As String
    Private strtxnflag As String
    Private strCrtdDtTm As String
    Private strapprove As String
    Private strPKID As String
    Private strDispFields As String
    Private strscreenxml As String
    Private StrOprBrID As String
    Private strbrid As String
    Private strprdid As String
    Private stracctid As String
    Private strPrdtID(2) As String
    Private strMsgID As String
    Private StringXml As String
    Private Ret(2) As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String

    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' True only while a transaction begun in FnDeleteFrmDB is still open, so its Finally block
    ''' knows whether to roll back.
    ''' </summary>
    Private TxnFlag As Boolean = False
    Private EFlag As Boolean
    Private strDSXml As String
    Private strretval As String
    Private StrMsgParam As String
    Private straddxml As String
    Private dsAddRef As New DataSet
    Private dsadd As New DataSet
    Private dradd As DataRow
    Private stradd As String
    Private count As Integer
    Private i As Integer
    Private j As Integer
    Private StrAddRet(2) As String
    Private StrCommitFld As String
    Private dsAddUpd As New DataSet
    Private objadd As New DAL_Address
    Private strEmpid As String
    Private stracctType As String

    Private dsby As New DataSet
    Private ds1 As New DataSet
    Private dss1 As New DataSet

    Private dssupd As New DataSet
    Private Dsparam As New DataSet
    Private dsdraft As New DataSet
    Private dss As New DataSet
    Private dshdr As New DataSet
    Private dssnew As New DataSet
    Private ds As New DataSet
    Private dsstat As New DataSet
    Private dsreturn As New DataSet
    Private DsSel As New DataSet
    Private dsDesc As New DataSet
    Private dsobj As New DataSet

    Private colparam As Collection
    ''' <summary>
    ''' Entity values (screen, user, menu, language, branch, tag, timestamps) filled by
    ''' FuncGetXMLString and read by name through FnRtnEntColValue.
    ''' </summary>
    Private ColnEntVar() As Collection

    '*|CloseHeader_Pub_Prv|*

#Region "Custom"
    ''' <summary>
    ''' Parses into a local dataset so the shared ds is left alone. It stamps the user's branch
    ''' (evBrId) into TBLCONTROL and returns "-1" with the rebuilt XML. TBLCONTROL must have a row,
    ''' or the Rows(0) access throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim dsInit As New DataSet
            Dim StrLclRet(2) As String

            dsInit.DataSetName = "DETAIL"
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsInit, strerrmsg, _ScrXmlSchema)
            dsInit.Tables("TBLCONTROL").Rows(0).Item("BranchID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrLclRet(0) = "-1"
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsInit, strerrmsg)
            Return StrLclRet

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Saves, queues, rejects or approves, depending on the operation tag. The connection is opened
    ''' before any branch, so the Finally block can close it on every path, including exceptions,
    ''' which are rethrown.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()

        Try

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            '************For validation section            
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strDispFields = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Example: menu "MNU", user "USR" and time "12 30" give "MNUUSR12 30", then
            ' "MNUUSR1230" after the Replace. Every data call in this request must pass this same
            ' key.
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Microsoft.VisualBasic.Strings.Replace(struniqueid, " ", "")

            passval = objTDll.FnDSToXML(ds)
            ' Requires TBLCONTROL to carry BranchID, EmployeeID and AccountType in its first row;
            ' these three values form the key of the pending copy.
            strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")
            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr                                 'get the connection string

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)   'create a connection

            If mode = "NC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                strbrid = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID")
                strEmpid = ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID")
                stracctType = ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)

                ' Receives the raw request XML rather than ds. Only a "-1" result goes on to queue
                ' the pending copy.
                StrLclRet = objdal.FnInsurance_Details(struniqueid, strXml, allowoverride)

                ' If this check fails, neither Return below runs. Control drops to the R/A checks,
                ' which don't match, so the non "-1" status leads to a rollback and a response
                ' with the current messages.
                If StrLclRet(0) = "-1" Then

                    passval = objTDll.FnDSToXML(ds)


                    ' The whole screen, serialised as passval, is stored as the pending copy.
                    ' FnApprove later reads it back and applies it.
                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strbrid, "", strCrtdBy, strCrtdDt, passval)
                    If StrLclRet(0) = "-1" Then
                        ' Commits only after both the insurance write and the queue insert
                        ' returned "-1"; a failed insert rolls both back.
                        objtxn.FuncCommitTransaction(struniqueid)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "-1"
                        Return StrLclRet
                    Else
                        objtxn.FuncRollbackTransaction(struniqueid)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "Error", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        StrLclRet(0) = "0"
                        Return StrLclRet
                    End If
                End If
            ElseIf mode = "MC" Or mode = "GC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption


                strbrid = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID")
                strEmpid = ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID")
                stracctType = ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")
                StrLclRet(0) = "-1"
                strconn = objBbkConfig.GetCnStr

                tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)

                strtxnflag = "Y"
                ' The approval-check status decides whether the modified screen is queued. Any
                ' status other than "-1" skips the insert, appends Err001 and rolls back below.
                StrLclRet = objuna.FnChkApprv(struniqueid, strScreen)

                strscreenxml = objTDll.FnDSToXML(ds)

                StrRet = objuna.FnFetchFrmUnAuth(struniqueid, strScreen, strScrMnVal, strbrid)


                If StrLclRet(0) = "-1" Then
                    StrLclRet = objuna.FnInsertUnAuth(struniqueid, strScreen, strScrMnVal, strbrid, "", strCrtdBy, strCrtdDt, strscreenxml)
                End If

                ' On success the response carries P001. Either way, slot 1 is first set to the raw
                ' message and then replaced by the full screen XML.
                If StrLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "Err001", "ERROR", objTDll.FNReadResource("Err001", strlang, "MSG"), "")
                    StrLclRet(1) = strerrmsg
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

                If StrLclRet(0) = "-1" Then
                    objtxn.FuncCommitTransaction(struniqueid)
                Else
                    objtxn.FuncRollbackTransaction(struniqueid)
                End If

                objtxn.FuncCloseConnection(struniqueid)
                Return StrLclRet
            End If

            ' For a reject, the commit decision below follows the status FnReject leaves in the
            ' StrLclRet field. For an approve, the status is forced to "-1" because FnApprove
            ' keeps its result in a local, so its outcome shows only through the appended message.
            If mode = "R" Then   'Reject
                Call FnReject()
            ElseIf mode = "A" Then   'Authorized
                Call FnApprove()
                StrLclRet(0) = "-1"
            End If

            If StrLclRet(0) = "-1" Then
                objtxn.FuncCommitTransaction(struniqueid)
            Else
                objtxn.FuncRollbackTransaction(struniqueid)
            End If

            ' The response is built from ds. After an approval, ds may have been replaced with the
            ' stored pending copy.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function

    ''' <summary>
    ''' Uses fields set earlier by FnSetToDB: struniqueid, strMnuid, strScrMnVal, strbrid and
    ''' strlang. It has no Return statement, so its value is Nothing; the outcome travels through
    ''' the StrLclRet field and the appended message.
    ''' </summary>
    Public Function FnReject() As String
        Dim lclstrxml As String
        Dim strHistOn As String
        Dim strunqid As String
        Dim strLclAcctID As String

        Dim lclstrxmlPRef As String
        lclstrxml = strScrMnVal


        strHistOn = FnIsHistory(struniqueid, strScreen, strMnuid)

        ' The reject and the later delete address the pending row by menu id and the
        ' BranchID|EmployeeID|AccountType key.
        StrLclRet = objuna.FnReject(struniqueid, strMnuid, lclstrxml, strbrid)
        strunqid = ds.Tables("Table").Rows(0).Item("ProposalNo")
        ' Runs whether or not the reject succeeded, and its result is not checked, so only the
        ' reject status decides P004 or E001.
        objuna.FnDeleteUnAuth(struniqueid, strMnuid, lclstrxml, strbrid) 'strMnuID in place of strScreen
        If StrLclRet(0) = "-1" Then
            strMsgID = "P004"
        Else
            strMsgID = "E001"
        End If

        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, strlang, "MSG"), "")


    End Function

    ''' <summary>
    ''' Rebuilds the pending key from ds and asks the queue to approve it. It then maps the returned
    ''' code to a message. On code "1" it also applies the stored screen through FnUpdate.
    ''' </summary>
    Public Function FnApprove()
        Dim StrLclRet(3) As String
        Dim lclstrxml As String
        Dim strHistOn As String
        Dim strunqid As String
        Dim strPrdID1, strLclAcctID, strEntity, strXML, strDocNo, strStat As String
        Dim strDefNoMod As Integer
        Dim strLclMode As String
        Dim DFFlag As String
        Dim NDFFlag As String
        Try

            lclstrxml = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")
            strHistOn = FnIsHistory(struniqueid, strScreen, strMnuid)
            strbrid = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID")
            strEmpid = ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID")
            stracctType = ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")
            StrLclRet = objuna.FnApprove(struniqueid, strMnuid, lclstrxml, strbrid, strCrtdBy, strCrtdDt)
            ' For code "1", slot 1 holds a table whose first cell is the stored screen XML. It
            ' takes two parses: first the outer result, then the inner screen. The inner screen
            ' replaces ds, so the update and the final response use the approved data.
            If StrLclRet(0) = "1" Then
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")
                ds = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                DFFlag = "y"
                NDFFlag = "y"
                ' The pending data is re-serialised with the current entity values before the
                ' update. Success gives P003 and failure gives E014.
                StrLclRet = objdal.FnUpdate(struniqueid, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg), DFFlag, NDFFlag) 'update existing record
                ' The pending copy is deleted after the update attempt, whatever the update
                ' returned.
                objuna.FnDeleteUnAuth(struniqueid, strMnuid, lclstrxml, strbrid)

                If StrLclRet(0) = "-1" Then
                    strMsgID = "P003"
                Else
                    strMsgID = "E014"
                End If

            ElseIf StrLclRet(0) = "2" Then
                strMsgID = "P003"
                StrLclRet(0) = "-1"
            ElseIf StrLclRet(0) = "3" Then
                strMsgID = "P007"
            ElseIf StrLclRet(0) = "4" Then
                strMsgID = "P008"
            ElseIf StrLclRet(0) = "5" Then
                strMsgID = "P007"
            End If
            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objthedll.FNReadResource(strMsgID, strlang, "MSG"), "")

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Loads data for display according to evOprtnTag (M, N, G, U, H, V). No transaction is begun.
    ''' The connection opened here is closed in Finally. A tag outside these falls through, and the
    ''' result is Nothing.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim lclstrxml As String
            Dim strOptag As String
            colparam = New Collection
            Dim lcldtparam As New DataTable
            Dim ret1 As String()
            Dim dsDesc As DataSet
            Dim dsobj As DataSet
            Dim strunqid, strLclAcctID, strLclEmpID, strLclAcctType As String
            Dim intRet(3) As String


            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strOptag = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Microsoft.VisualBasic.Strings.Replace(struniqueid, " ", "")
            strbrid = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID")
            strLclEmpID = ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID")
            strLclAcctType = ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")

            strconn = objBbkConfig.GetCnStr

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)


            ' Initialises the queue component before any branch uses it.
            objuna.FuncInitComp()

            If strOptag = "M" Then                            '************************ To modify Account Details 
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' On "-1", the first row of the returned table overwrites six TBLCONTROL fields:
                ' BrID→BranchID, EmpID→EmployeeID, AcctType→AccountType, ISHOAcct→IsHoAccount,
                ' OprtnName→BusinessOperation, AcctId→AccountNo. Any other status yields V017 with
                ' the request data echoed.
                StrLclRet = objdal.FnGetARCAmt(struniqueid, strbrid, strLclEmpID, strLclAcctType)


                If StrLclRet(0) = "-1" Then


                    dsDesc = objthedll.FnXMLToDS(StrLclRet(1), "")

                    ds.Tables("TBLCONTROL").Rows(0).Item("BranchID") = dsDesc.Tables(0).Rows(0).Item("BrID")
                    ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID") = dsDesc.Tables(0).Rows(0).Item("EmpID")
                    ds.Tables("TBLCONTROL").Rows(0).Item("AccountType") = dsDesc.Tables(0).Rows(0).Item("AcctType")
                    ds.Tables("TBLCONTROL").Rows(0).Item("IsHoAccount") = dsDesc.Tables(0).Rows(0).Item("ISHOAcct")
                    ds.Tables("TBLCONTROL").Rows(0).Item("BusinessOperation") = dsDesc.Tables(0).Rows(0).Item("OprtnName")
                    ds.Tables("TBLCONTROL").Rows(0).Item("AccountNo") = dsDesc.Tables(0).Rows(0).Item("AcctId")

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"
                    Return StrLclRet

                Else
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If


            ElseIf strOptag = "N" Then              '************************ To display New record
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' A validator status of "0" is returned unchanged, so the caller gets the
                ' validator's own XML.
                StrLclRet = objBL.FnRecValdtn(struniqueid, strXml)
                If StrLclRet(0) = "0" Then
                    Return StrLclRet
                End If

                ' Only a "-1" result lets a new entry go ahead, with the request echoed back; any
                ' other result returns V027.
                intRet = objdal.FnAcctExists(struniqueid, strbrid, strLclEmpID, strLclAcctType)

                If intRet(0) = "-1" Then
                    StrLclRet(0) = "-1"

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                Else
                    StrLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V027", "PROCESS", objTDll.FNReadResource("V027", strlang, "MSG"), "")
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strOptag = "G" Then                              '******************* Draft Mode
                ' Draft storage nests the screen XML inside the first cell. HDU_PK_ID is reset to
                ' the key used for the fetch. When no draft row exists, this branch returns
                ' nothing and the function's result is Nothing.
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                StrLclRet = objdraft.FnGetDraft(struniqueid, strPKID)
                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    dsdraft.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft, strerrmsg)
                    Return StrLclRet
                End If

            ElseIf strOptag = "U" Then                            '****************** Un Authorized Mode
                ' The pending record is also nested in a first cell. The response is built from
                ' that pending copy (dssnew), not from the request's ds.
                StrLclRet = objuna.FnGETUnAuth(struniqueid, strPKID)
                dss = objTDll.FnXMLToDS(StrLclRet(1), "")


                dssnew = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")
                ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOptag, StrOprBrID, "N", "N")


                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dssnew, strerrmsg)
                Return StrLclRet

            ElseIf strOptag = "H" Then
                objBL.ScrXmlSchema = _ScrXmlSchema

                '************************* History
                If DsSel.Tables.Count > 0 Then
                    dss = DsSel.Copy()
                    ' FnAssignToDS adds new columns, so the copied first table must not already
                    ' contain BrID, PrdID or AcctID.
                    FnAssignToDS(dss, "BrID", strbrid)
                    FnAssignToDS(dss, "PrdID", strprdid)
                    FnAssignToDS(dss, "AcctID", stracctid)

                    dss.Tables(0).TableName = "BRS_tInstEnt"
                    dss.DataSetName = "DETAIL"
                    Dim dsstInstadd As New DataSet

                    If ret1(0) = "-1" Then
                        dsstInstadd = New DataSet
                        dsstInstadd = objTDll.FnXMLToDS(ret1(1), "")
                        ds.Tables("TBLCONTROL").Rows(0).Item("HAddTr") = objTDll.FnXMLInAttrFrmt(dsstInstadd)
                    End If

                    ObjWELNONO.FnReturnRecStatusEnt(struniqueid, strlang, strScreen, strScrMnVal, ColnEntVar, strOptag, StrOprBrID, "N", "N")
                    If StrLclRet(0) = "-1" Then
                        dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrLclRet(0) = "-1"
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                End If
                Return StrLclRet

            ElseIf strOptag = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrLclRet = objBL.FnRecValdtn(struniqueid, strXml)


                ' On validation failure, the validator's reply is parsed back into ds and the
                ' entity values, and its text becomes the message list.
                If StrLclRet(0) = "0" Then
                    objXMLMsg.FuncGetXMLString(StrLclRet(1), ColnEntVar, ds, strerrmsg, "")
                    strerrmsg = StrLclRet(1)
                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return StrLclRet
                End If

                ' Same field mapping as the "M" branch. On "-1" the refreshed screen is returned
                ' at once.
                StrLclRet = objdal.FnGetARCAmt(struniqueid, strbrid, strLclEmpID, strLclAcctType)


                If StrLclRet(0) = "-1" Then


                    dsobj = objthedll.FnXMLToDS(StrLclRet(1), "")


                    ds.Tables("TBLCONTROL").Rows(0).Item("BranchID") = dsobj.Tables(0).Rows(0).Item("BrID")
                    ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID") = dsobj.Tables(0).Rows(0).Item("EmpID")
                    ds.Tables("TBLCONTROL").Rows(0).Item("AccountType") = dsobj.Tables(0).Rows(0).Item("AcctType")
                    ds.Tables("TBLCONTROL").Rows(0).Item("IsHoAccount") = dsobj.Tables(0).Rows(0).Item("ISHOAcct")
                    ds.Tables("TBLCONTROL").Rows(0).Item("BusinessOperation") = dsobj.Tables(0).Rows(0).Item("OprtnName")
                    ds.Tables("TBLCONTROL").Rows(0).Item("AccountNo") = dsobj.Tables(0).Rows(0).Item("AcctId")

                    StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrLclRet(0) = "-1"

                    Return StrLclRet


                End If

                ' When no amount row is found, the record status is read by BrID, PrdID and
                ' ProposalNo from the request's "Table". The status values are copied into the
                ' entity values when available.
                StrLclRet = objdal.FnFetchRecStatus(struniqueid, ds.Tables("Table").Rows(0).Item("BrID"), ds.Tables("Table").Rows(0).Item("PrdID"), ds.Tables("Table").Rows(0).Item("ProposalNo"))

                If StrLclRet(0) = "-1" Then
                    dsstat = objthedll.FnXMLToDS(StrLclRet(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                End If
                StrLclRet(0) = "-1"
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dss, strerrmsg)
                ' This path always ends with status "0" and message P019, built over ds.
                StrLclRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                StrLclRet(1) = strerrmsg
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return StrLclRet
            End If

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(struniqueid)
        End Try


    End Function

    ''' <summary>
    ''' Deletes pending records for the account link. It requires TBLCONTROL and BRS_tInstEnt in the
    ''' request, each with a first row, or the Rows(0) reads throw.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try


            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)


            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strDispFields = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Microsoft.VisualBasic.Strings.Replace(struniqueid, " ", "")
            ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrID

            strbrid = ds.Tables("BRS_tInstEnt").Rows(0).Item("BrID")
            strprdid = ds.Tables("BRS_tInstEnt").Rows(0).Item("PrdID")
            stracctid = ds.Tables("BRS_tInstEnt").Rows(0).Item("AcctID")

            strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("BranchID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("EmployeeID") & "|" & ds.Tables("TBLCONTROL").Rows(0).Item("AccountType")

            passval = objTDll.FnDSToXML(ds)
            strconn = objBbkConfig.GetCnStr         'get the connection string
            ' Preset to "-1" so that the deletion below always runs for mode "D".
            StrLclRet(0) = "-1"

            tranmode1 = objtxn.FuncCreateConnection(struniqueid, strconn)       'create a connection
            tranmode2 = objtxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)
            ' Raised right after the transaction begins and cleared after commit or rollback. If
            ' an exception occurs, or the mode is not "D" (no commit happens), the flag is still
            ' set and Finally rolls back.
            TxnFlag = True
            Dim ds2 As New DataSet
            ds2 = objthedll.FnXMLToDS(passval, "")
            strDSXml = objthedll.FnDSToXML(ds2)
            Dim strLclMode As String = mode
            If strLclMode = "D" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                If StrLclRet(0) = "-1" Then
                    ' Removes pending rows by menu id and the BranchID|EmployeeID|AccountType key.
                    ' On success P002 is appended, and slot 1 holds the message until the full
                    ' response replaces it below. On failure the callee's status is kept, which
                    ' leads to rollback.
                    StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)


                    If StrLclRet(0) = "-1" Then
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                        Else
                            strerrmsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If
                ElseIf StrLclRet(0) = "-1" Then
                    StrLclRet = objuna.FnDelUnAuthRecs(struniqueid, strMnuid, strScrMnVal, strlang)
                    If StrLclRet(0) = "-1" Then
                        If StrLclRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objthedll.FNReadResource("P002", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                        Else
                            strerrmsg = StrLclRet(1)
                            StrLclRet(0) = "0"
                        End If
                    End If
                End If
                If StrLclRet(0) = "-1" Then
                    objDATxn.FuncCommitTransaction(struniqueid)
                    TxnFlag = False   'Means transaction is no more active
                Else
                    objDATxn.FuncRollbackTransaction(struniqueid)
                    TxnFlag = False  'Means transaction is no more active
                End If
            End If
            ' The response is built from ds for every mode, including modes where nothing was
            ' deleted.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            StrRet = StrLclRet


            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(struniqueid)
            End If


            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function


    ''' <summary>
    ''' Parses the request only to read its entity values. The return value is the list dataset for
    ''' strPurpose, serialised to XML; the request's own data is not echoed.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String


        Dim ds As New DataSet

        objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

        Try
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strMnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            mode = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StringXml = objthedll.FnDSToXML(ds)
            strCrtdDtTm = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm
            struniqueid = Microsoft.VisualBasic.Strings.Replace(struniqueid, " ", "")

            ds = ObjWELNONO.FnRtnListItem(struniqueid, strPurpose, Nothing, Nothing)

            Return objthedll.FnDSToXML(ds)
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Handles control events. Only the TXTInsuranceCompany control does work. The connection key
    ''' is built without removing spaces, from strMnuid and strCrtdDtTm left by an earlier
    ''' entry-point call on this instance; strconn comes from that call too. So one of those calls
    ''' must run first.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal allowoverride As Boolean = False)
        Try
            Dim dsAcctInfo As New DataSet
            Dim dsInsDtls As New DataSet

            Dim InsAmt, IntAmt, NoOfYrs, BaseIntRate As Double

            Dim ValDate As String
            Dim lclstrxml As String
            Dim strInsCmp, strGrpID, strResMsg, strmsgtxt, strParam As String
            Dim dsret1 As DataSet
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strScreen = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ValDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ValDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            struniqueid = strMnuid & strCrtdBy & strCrtdDtTm

            ' ProposalNo and InsuranceCompany are read before the control name is checked, so the
            ' request needs "Table" with a first row for any control.
            stracctid = ds.Tables("Table").Rows(0).Item("ProposalNo")

            strInsCmp = ds.Tables("Table").Rows(0).Item("InsuranceCompany")

            objDATxn.FuncCreateConnection(struniqueid, strconn)
            ' Insurance details are fetched only when the screen's group id is "INS" and a
            ' proposal number is present.
            strGrpID = objdal.FnFetchGroupID(struniqueid, strScreen)


            objDATxn.FuncBeginTransaction(struniqueid, DAComCon.UdtTransactionLevel.ReadCommitted)

            If ctrlname = "TXTInsuranceCompany" Then
                If Not stracctid = "" Then
                    If strGrpID = "INS" Then

                        strbrid = ds.Tables("Table").Rows(0).Item("BrID")
                        strprdid = ds.Tables("Table").Rows(0).Item("PrdID")
                        stracctid = ds.Tables("Table").Rows(0).Item("ProposalNo")
                        strInsCmp = ds.Tables("Table").Rows(0).Item("InsuranceCompany")

                        '*** Fetch Insurance Details
                        StrRet = objdal.FnFetchInsDetails(struniqueid, strbrid, strprdid, stracctid, strGrpID)

                        ' In this call, a "-1" result is the validation failure. The caption of
                        ' INS_tCompanyEnt/InsCmpID is substituted into the V002 text, which is
                        ' read in "en-US" regardless of the user's language, and status "0" is
                        ' returned.
                        If StrRet(0) = "-1" Then

                            strmsgtxt = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, "INS_tCompanyEnt", "InsCmpID")
                            strResMsg = objthedll.FNReadResource("V002", "en-US", "MSG")
                            strParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strmsgtxt, strResMsg)


                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strParam, "")
                            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            StrLclRet(0) = "0"
                            Return StrLclRet

                        End If

                        dsInsDtls = objthedll.FnXMLToDS(StrRet(1), "")

                        ' Copies PolicyTerm to InsurancePeriod, InsuranceRate to InsuranceRate,
                        ' and InsurancePremium to Premium, from the first row.
                        ds.Tables("Table").Rows(0).Item("InsurancePeriod") = dsInsDtls.Tables("Table").Rows(0).Item("PolicyTerm")
                        ds.Tables("Table").Rows(0).Item("InsuranceRate") = dsInsDtls.Tables("Table").Rows(0).Item("InsuranceRate")
                        ds.Tables("Table").Rows(0).Item("Premium") = dsInsDtls.Tables("Table").Rows(0).Item("InsurancePremium")

                        StrRet(0) = "-1"
                        If ctrlname = "btnHidden" And Eventname = "ServerClick" Then
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                End If
            End If
            ' Every path that does not return early reports "-1" with the current ds, whether or
            ' not anything was changed.
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objDATxn.FuncCloseConnection(struniqueid)
        End Try
    End Function

#End Region

    '*|CloseHeader_Prop|*
#Region "Property"
    ''' <summary>
    ''' Read by FnReadCaption in FnCallFrmUIEvent and passed to objBL before validation.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to every FuncGetXMLString parse and to objBL, so it should be set before any entry
    ''' point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    Public Property ParentScrId As String

        Get

            Return _ParentScrId

        End Get

        Set(ByVal value As String)

            _ParentScrId = value
        End Set


    End Property


    Public Property ParentMnuId As String

        Get

            Return _ParentMnuId

        End Get

        Set(ByVal value As String)

            _ParentMnuId = value

        End Set


    End Property

    Public Property ParentXML As String

        Get

            Return _ParentXML

        End Get

        Set(ByVal value As String)

            _ParentXML = value

        End Set


    End Property
#End Region
#Region " Methods "
    ''' <summary>
    ''' Reads the next value for strPurpose, writes it back with SetNextValue, and returns the Value
    ''' from that second reply. If the first reply has no table or no row, no Return runs and the
    ''' result is Nothing.
    ''' </summary>
    Public Function FuncGenAcctID(ByVal strunqid As String, ByVal strPurpose As String) As String

        Try
            Dim strSeqVal As String

            Dim ds As New DataSet
            Dim dsret As New DataSet

            With objSeqGen
                ds = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose), "")

                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strSeqVal = ds.Tables(0).Rows(0).Item("Value")
                        dsret = objthedll.FnXMLToDS(.SetNextValue(strunqid, strSeqVal, strPurpose), "")
                        Return dsret.Tables(0).Rows(0).Item("Value")
                    End If
                End If

            End With

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Adds audit and approval columns to the first table of the given XML and returns it in
    ''' attribute format. The approval stamps depend on whether the menu's approval check returns
    ''' "0".
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

        Dim dsOrg1 As New DataSet
        Dim StrLclRet(2) As String
        Dim intRet As Integer
        Dim strAddsXmlNew As String
        Dim dtParams As DataTable

        Try


            Dim dtSig As New DataTable


            dsOrg1 = objTDll.FnXMLToDS(strAddsXml, "")


            ' For NC and GC, a "0" check stamps "Auto" as approver with APPROVE "Y". Otherwise the
            ' approver is left empty, APPROVE is "N" and SENDTOEDIT is "Y".
            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                If StrLclRet(0) = "0" Then
                    FnAssignToDS(dsOrg1, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsOrg1, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsOrg1, "APPROVE", "Y")
                    FnAssignToDS(dsOrg1, "REJECT", "N")
                    FnAssignToDS(dsOrg1, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsOrg1, "LSTAPPRVDBY", "")
                    FnAssignToDS(dsOrg1, "LSTAPPRVDDT", "")
                    FnAssignToDS(dsOrg1, "APPROVE", "N")
                    FnAssignToDS(dsOrg1, "REJECT", "")
                    FnAssignToDS(dsOrg1, "SENDTOEDIT", "Y")
                End If

                FnAssignToDS(dsOrg1, "PURPOSE", Purp)
                FnAssignToDS(dsOrg1, "ID", KeyFldID)
                FnAssignToDS(dsOrg1, "SUBID", SubID)
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsOrg1, "LSTMODBY", AccessdBy)
                FnAssignToDS(dsOrg1, "LSTMODDT", AccessdDt)
            ElseIf Oprtn = "A" Then
                StrLclRet = objuna.FnChkApprv(struniqueid, strMnuid)
                If StrLclRet(0) = "0" Then
                    FnAssignToDS(dsOrg1, "LSTAPPRVDBY", "Auto")
                    FnAssignToDS(dsOrg1, "LSTAPPRVDDT", AccessdDt)
                    FnAssignToDS(dsOrg1, "APPROVE", "Y")
                    FnAssignToDS(dsOrg1, "REJECT", "N")
                    FnAssignToDS(dsOrg1, "SENDTOEDIT", "N")
                Else
                    FnAssignToDS(dsOrg1, "APPROVE", "Y")
                    FnAssignToDS(dsOrg1, "REJECT", "N")
                    FnAssignToDS(dsOrg1, "SENDTOEDIT", "N")
                End If

                FnAssignToDS(dsOrg1, "PURPOSE", Purp)
                FnAssignToDS(dsOrg1, "ID", KeyFldID)
                FnAssignToDS(dsOrg1, "SUBID", SubID)
            End If


            ' Added for every Oprtn, so an unmatched tag still gets these two columns.
            FnAssignToDS(dsOrg1, "CRTDBY", AccessdBy)
            FnAssignToDS(dsOrg1, "CRTDDT", AccessdDt)
            strAddsXmlNew = objTDll.FnXMLInAttrFrmt(dsOrg1)
            Return strAddsXmlNew
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the next value for strPurpose, optionally per branch, without calling SetNextValue;
    ''' FuncGenCodeChk does that step. It returns Nothing when the reply has no row.
    ''' </summary>
    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBranchID As String = "")

        Try
            Dim strSeqVal As String

            Dim ds As New DataSet
            Dim dsret As New DataSet

            With objSeqGen
                ds = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBranchID), "")


                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strSeqVal = ds.Tables(0).Rows(0).Item("Value")


                        Return strSeqVal

                    End If
                End If

            End With

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Writes strCurVal back to the sequence. If the reply's Changed is not "0", the returned Value
    ''' is used; otherwise strCurVal is kept. Example: current "105" with Changed "0" gives "105";
    ''' Changed "1" with Value "106" gives "106".
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBranchID As String = "")

        Try
            Dim strSeqVal As String

            Dim ds As New DataSet
            Dim dsRet As New DataSet
            With objSeqGen
                dsRet = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strCurVal, strPurpose, "", strBranchID), "")

                ' Requires the reply to have a first row; an empty reply throws here.
                If dsRet.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strSeqVal = dsRet.Tables(0).Rows(0).Item("Value")
                Else
                    strSeqVal = strCurVal
                End If

                Return strSeqVal
            End With

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Adds a string column to the first table and sets it in the first row only.
    ''' DataColumnCollection.Add throws if the name already exists, so each name can be added once
    ''' per dataset. A Nothing value fails on ToString. There is no Return, so the result is
    ''' Nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

End Class

End Namespace
