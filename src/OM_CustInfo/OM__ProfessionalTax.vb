Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.DateTime

Imports System.Type
Imports System.Double

Imports WELNONOFRW.FRW

Namespace OM_CustInfo
''' <summary>
''' Nearly all working values are instance fields shared between methods, so two calls running at
''' once on one instance would overwrite each other's strUnqID, strerrmsg, ds and dsRtn. Each entry
''' point refills these fields itself rather than relying on an earlier call.
''' </summary>
Public Class OM__ProfessionalTax

    '** Global Objects creation
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    Dim objBbkConfig As New CBS_Config.CBS_Config
    Dim objBL As New BL_CustInfo.clsBL_CustomerMaster
    Dim objdraft As New TTDraft.DAL_Draft
    Dim objdal As New DAL_CustInfo.clsDAL_IncomeTax
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN()
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connections and transactions are tracked by the string key strUnqID. Create, begin, commit,
    ''' rollback and close must all receive the same key, so strUnqID must not change between
    ''' opening and closing in one call.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence source used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Each call passes
    ''' strUnqID, so the sequence calls run under the connection opened with that key.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' A second instance of the same type as objUnAuth. The save, delete and address paths use this
    ''' one, while the "U" branch of FnFetchFrmDB reads through objUnAuth.
    ''' </summary>
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Event-variable collections handed to objXMLMsg.FuncGetXMLString on every parse and then read
    ''' with FnRtnEntColValue. FuncSetXMLString also writes them back into each reply, so changes
    ''' such as the evTaskName set in FnFetchFrmDB reach the screen.
    ''' </summary>
    Dim ColnEntVar() As Collection

    ''' <summary>
    ''' strKeyID is used only by the "U" branch of FnFetchFrmDB, where it holds the queue key read
    ''' from TBLCONTROLDEF.HDU_PK_ID.
    ''' </summary>
    Dim _ParentMnuId, strKeyID As String
    ''' <summary>
    ''' Receives the two-part result of FnGETUnAuth: status in element 0 and XML in element 1.
    ''' </summary>
    Dim strRtn(1) As String

    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Dim strScrChangXML As String

    Private _ScrXmlCaption, _ParentScrId As String
    ''' <summary>
    ''' These strings are filled by FnAssgnEvToStr or by the entry points. Because they are fields,
    ''' a value left by a previous call remains until the next call overwrites it.
    ''' </summary>
    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID As String
    Dim StrBrId, strchecksum, StrCommitFld As String, stradd, strCrtdDtTime, strerrmsg As String, strlang As String, strTblName As String
    Dim strOPRTN As String, strUnqID As String, strScrMnVal As String, strMsgID As String, StrFldNm As String
    Dim StrtblNm As String, mode As String, tranmode1 As Boolean, tranmode2 As Boolean, strconn As String, strPrdId As String
    Dim StrDispFld As String, strCusId As String, StrMsgParam As String, strscreenxml As String
    ''' <summary>
    ''' dsRtn is the parsed screen message that most methods change and serialize back. ds is the
    ''' copy filled by FnAssgnEvToStr, which FnFetchFrmDB and FnDeleteFrmDB serialize instead.
    ''' </summary>
    Dim dsRtn As New DataSet(), dsBy As New DataSet(), ds As New DataSet(), DsSel As New DataSet(), dss As New DataSet(), dsdraft As New DataSet(), dsChrgTmp As New DataSet()
    Dim dsnew As New DataSet(), DsObj As New DataSet, dsAddRef As New DataSet, dsAdd As New DataSet, dsDesc As New DataSet
    Dim DRW As DataRow, dradd As DataRow
    Dim dssnew As New DataSet, dssupd As New DataSet, dsreturn As New DataSet, StrOprBrId, strtxnflag As String, strScrID As String
    ''' <summary>
    ''' Each array is declared with upper bound 2, so it has three slots, but only 0 (status) and 1
    ''' (XML or message) are filled by the shown methods.
    ''' </summary>
    Dim StrRet(2) As String, StrUnRet(2) As String, StrAddRet(2) As String, StrRetLcl(2) As String, strChargeID(2) As String
    Dim Ret(2) As String, RetDesc(2) As String, strLclRet(2) As String, strAppRet(2) As String, StrSelChkLstItems() As String
    Dim inti, IntVald As Integer

    ''' <summary>
    ''' Parses the message, opens and then closes a connection without any data call, and always
    ''' replies "-1" with dsRtn and the current messages serialized.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            ' This local ds hides the class-level ds, so FnAssgnEvToStr fills a throwaway DataSet
            ' here and the shared field is left as it was.
            Dim ds As New DataSet()
            Dim strout(2) As String

            ds.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' The same XML is parsed a second time into dsRtn. dsRtn, not the local ds, is what
            ' goes back to the screen.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            'open transaction
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            'Close Transaction

            objtxn.FuncCloseConnection(strUnqID)
            ' "-1" is this class's success code. The screen receives it together with the
            ' serialized dsRtn built on the next line.
            strout(0) = "-1"
            strout(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strout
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

    ''' <summary>
    ''' FnSetToDB replaces _ParentMnuId with the evScrId event value on every save, so a value set
    ''' through this property does not reach the unauthorized-queue calls.
    ''' </summary>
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
    ''' Parses strXML into DS using _ScrXmlSchema, then reads the event values into fields: menu,
    ''' user, timestamp, browser language, operation tag, branch and screen. The rest of the class
    ''' depends on these fields, above all strconn, strOPRTN, strlang and strUnqID, so every entry
    ''' point calls this first. The event values are read from the class field ColnEntVar after it
    ''' has been passed to the parser.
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
            ' The connection key joins user, menu and timestamp, then drops every space. For
            ' example, user "u1", menu "m2" and timestamp "t 3" give "u1m2t 3" and then "u1m2t3".
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the screen's data according to strOPRTN. NC and GC queue the record for approval and
    ''' call FngetIncomeTax, MC calls FuncUpdIncomeTax, and A removes the queued entry and calls
    ''' FnAppIncTax. All work runs in one ReadCommitted transaction that is committed only when the
    ''' data call returns "-1", and Finally closes the connection on every exit, including the early
    ''' NC/GC return and exceptions.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try

            Dim uniDS As New DataSet
            Dim SetDs As New DataSet
            Dim Dtmst As New DataSet
            Dim Dtchrgerr As New DataSet
            'Fields for committing Changes
            Dim intCommitFld As String = "0"
            'Fields Assigned from TBLCONTROL columns of Dataset

            Dim strEmpNo As String
            Dim strBusnsDt As String
            Dim strEmpID As String
            Dim strTaxID As String
            Dim strMonDed As String
            Dim strBalance As String
            Dim strStDt As String
            Dim stredDt As String
            Dim strCurrnInst As String
            Dim strTotInst As String
            Dim strDEmpNo As String
            Dim strScrMVal As String
            Dim strApprv As String
            Dim strdata As String
            Dim stredit As String
            '************

            Dim strSqlTmp As String
            'Fields Assigned from Details of Reference Obejct

            Dim StrErrDesc As String
            Dim intI As Integer
            Dim strval, strParVal As String
            ' strCommitFld is a field, so it is reset to "-1" on each call. Only a failed queue
            ' insert on the NC/GC path lowers it to "0".
            strCommitFld = "-1"
            ' The class ds holds the copy stored in the unauthorized queue, while dsRtn is sent to
            ' the data layer and echoed back to the screen.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TBLCONTROL row 0 must exist with BranchId, EmpNo, DEmpNo and TaxID. If any is
            ' missing, an exception is thrown before the transaction begins, and Finally still
            ' closes the connection.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            strEmpNo = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strTblName = dsRtn.Tables(0).TableName

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

            ' The queue calls below are keyed by this screen ID, whatever was assigned through the
            ' ParentMnuId property.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            strEmpID = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' The queue's record value joins EmpNo and DEmpNo with a bar. For example, EmpNo "E5"
            ' and DEmpNo "D9" give "E5|D9".
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("DEmpNo")
            strApprv = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strTaxID = dsRtn.Tables("TBLCONTROL").Rows(0)("TaxID")
            ' Replaces the evBrId value read in FnAssgnEvToStr, so every queue call in this method
            ' uses branch "1".
            StrOprBrId = "1"
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' strXml is overwritten with the serialized class ds, so the queue stores that
                ' DataSet rather than the raw incoming message.
                strXml = objTDll.FnDSToXML(ds)
                If _ParentMnuId <> "" Then
                    'Inserting the details for the form into Unauth Table inorder to mark as unapproved transaction
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        ' A failed insert (any status but "-1") sets strCommitFld to "0". That
                        ' forces the rollback below even if FngetIncomeTax succeeds.
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strEmpID, strApprv, strBusnsDt, strXml)
                        If Ret(0) <> "-1" Then strCommitFld = "0"
                    End If
                End If
                strdata = objTDll.FnDSToXML(dsRtn)
                ' The local data call receives the employee number and the whole serialized dsRtn.
                ' Its status decides, together with strCommitFld, whether to commit.
                strLclRet = objdal.FngetIncomeTax(strUnqID, strEmpNo, strdata)

                ' In this class a data call returning "-1" means success: when the queue insert
                ' did not fail either, the work is committed and "-1" goes back to the screen.
                ' Anything else rolls back and returns "0". Both outcomes append message P006.
                If strLclRet(0) = "-1" And strCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            ' The update is keyed by EmpNo and TaxID and receives the serialized dsRtn. "-1"
            ' commits with message P001; anything else rolls back with the P006 text.
            If strOPRTN = "MC" Then
                stredit = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FuncUpdIncomeTax(strUnqID, strEmpNo, strTaxID, stredit)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            End If

            ' Approval reads the queue key from TBLCONTROLDEF.HDU_PK_ID and deletes that queued
            ' entry before approving. Both calls share one transaction, so a failed FnAppIncTax
            ' also undoes the delete. The delete's own result is not checked; only FnAppIncTax's
            ' status decides the commit.
            If strOPRTN = "A" Then
                ' This local strapprove hides the class field of the same name, and it holds the
                ' serialized dsRtn sent to FnAppIncTax.
                Dim strapprove As String
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                objdal.FnDelAuthRec(strUnqID, strPKID)
                strapprove = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnAppIncTax(strUnqID, strEmpNo, strapprove)
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                    StrRet(0) = "-1"
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E014", "ERROR", objTDll.FNReadResource("E014", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            End If
            ' The MC and A branches reach this point and return dsRtn with the appended P001,
            ' P003, P006 or E014 message.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' Runs after every path, including the early NC/GC return, so the connection opened
            ' under strUnqID is always released.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Asks the data layer whether child records block approval, using BrID from CUS_tCusMst and
    ''' PrdID and AcctID from CUS_tShrAcctMst. It reports through the ByRef strLclRet array, which
    ''' hides the class field of the same name. Rows in both tables are required, or the lookup
    ''' throws.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        'Purpose           :Check if any child Record also exist
        'Input Parameters  :strUnqID-Unique number  ds-Dataset which contains all xml strings
        Try
            Dim i, Intvalid As Integer
            Dim strAcctID As String
            Dim strBusnsDt As String
            Dim dsvalid As DataSet
            Dim strMsgParam As String
            Dim strRetntVal(2) As String
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            strRetntVal = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strBusnsDt)
            ' If the caller already marked a failure, its message becomes the base of strerrmsg,
            ' so any child errors found below are appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsvalid = New DataSet

            ' A "0" status carries a table of errors in its XML. Each row's ERRORNO selects a
            ' localized text and VALUE fills its parameter. For example, two rows produce two
            ' appended messages, strLclRet(0) becomes "0", and strLclRet(1) holds both. With zero
            ' rows, strLclRet is left as the caller passed it.
            If strRetntVal(0) = "0" Then
                dsvalid = objTDll.FnXMLToDS(strRetntVal(1), "")
                For Intvalid = 0 To dsvalid.Tables(0).Rows.Count - 1
                    strLclRet(0) = strRetntVal(0)
                    strerrmsg1 = objTDll.FNReadResource(dsvalid.Tables(0).Rows(Intvalid)("ERRORNO"), strlang, "MSG")
                    strMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsvalid.Tables(0).Rows(Intvalid)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsvalid.Tables(0).Rows(Intvalid)("ERRORNO"), "ERROR", strMsgParam, "")
                    strLclRet(1) = strerrmsg
                Next Intvalid
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for display according to strOPRTN. "M" and "V" read the approved schedule, "U"
    ''' reads the queued copy awaiting approval, and every other tag returns the message with
    ''' evTaskName set to "ChkLstBoxLoad". It only opens a connection with no transaction, and
    ''' Finally closes it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsAudRtn As DataSet
            Dim strErr As String
            Dim chkds As DataTable
            Dim Appchkds As DataTable
            Dim Repchkds As DataTable
            Dim partchk As DataTable
            Dim strBusnsDt As String
            Dim strScrVal As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            strCusId = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            ' TBLCONTROLDEF row 0 with HDU_PK_ID is required for every operation tag, so a message
            ' without it throws before any branch runs.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The record value here is BranchId and EmpNo joined by a bar. For example, "B1" and
            ' "E5" give "B1|E5".
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Or strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' The approved schedule is looked up by EmpNo and TaxID. On "-1", its XML
                ' supplies the tax values copied into TBLControl.
                strLclRet = objdal.FnFetchIncomeTax(strUnqID, strCusId, dsRtn.Tables("TBLCONTROL").Rows(0)("TaxID"))
                If strLclRet(0) = "-1" Then
                    Dim drp1 As DataRow
                    Dim dsret As New DataSet
                    Dim DsBrDt As New DataSet
                    Dim dsresult As New DataSet

                    DsBrDt = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' The fetched values are copied into the class ds, not dsRtn, and ds is what
                    ' the M/V reply serializes. The first table of the fetched XML must have at
                    ' least one row.
                    drp1 = ds.Tables("TBLControl").Rows(0)
                    drp1("TaxID") = DsBrDt.Tables(0).Rows(0)("TaxID")
                    drp1("MonDed") = DsBrDt.Tables(0).Rows(0)("MonDed")
                    drp1("Balance") = DsBrDt.Tables(0).Rows(0)("Balance")
                    drp1("StDt") = DsBrDt.Tables(0).Rows(0)("StDt")
                    drp1("EndDt") = DsBrDt.Tables(0).Rows(0)("EndDt")
                    drp1("CurrnInst") = DsBrDt.Tables(0).Rows(0)("CurrnInst")
                    drp1("TotInst") = DsBrDt.Tables(0).Rows(0)("TotInst")
                    drp1 = Nothing
                End If
                Dim dsconstSchm As New DataSet

                ' Only "0" counts as not found. It returns status "1" with V017. Any other status,
                ' including values other than "-1", is reported as "-1".
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"

                End If

                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Return strLclRet
            End If

            If strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet(0) = "-1"

            ElseIf strOPRTN = "G" Then

            ElseIf strOPRTN = "U" Then
                Dim dssSchmAsset As New DataSet
                ' The key comes from the class ds. FnGETUnAuth returns XML whose first cell holds
                ' a second XML document, which is parsed again below and replaces ds.
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                If strRtn(0) = "-1" Then
                    dsAudRtn = objTDll.FnXMLToDS(strRtn(1), "")
                    ' From here on ds is the stored document, so the reply shows the queued
                    ' values, not the ones the screen sent.
                    ds = New DataSet
                    ds = objTDll.FnXMLToDS(dsAudRtn.Tables(0).Rows(0).Item(0), "")
                    ' The requested key is written back, so the reply still carries the HDU_PK_ID
                    ' the screen asked for.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                    Dim drow As DataRow
                    drow = ds.Tables("TBLCONTROL").Rows(0)
                    ' These values are read from whichever table is first in the stored document
                    ' and copied into its TBLCONTROL row.
                    drow("DEmpNo") = ds.Tables(0).Rows(0)("DEmpNo")
                    drow("EmpNo") = ds.Tables(0).Rows(0)("EmpNo")
                    drow("BranchID") = ds.Tables(0).Rows(0)("BranchID")
                    drow("StDt") = ds.Tables(0).Rows(0)("StDt")
                    drow("EndDt") = ds.Tables(0).Rows(0)("EndDt")
                    drow("MonDed") = ds.Tables(0).Rows(0)("MonDed")
                    drow("Balance") = ds.Tables(0).Rows(0)("Balance")
                    drow("CurrnInst") = ds.Tables(0).Rows(0)("CurrnInst")
                    drow("TotInst") = ds.Tables(0).Rows(0)("TotInst")
                    drow = Nothing
                    Dim drowHDU As DataRow
                    drowHDU = ds.Tables("TBLCONTROLDEF").Rows(0)
                    drowHDU("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    drowHDU = Nothing

                End If
                ' Any status but "-1" returns "1" with V017 and skips the success serialization.
                If strRtn(0) <> "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"
                End If
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                Return strLclRet

            ElseIf strOPRTN = "H" Then
            End If

            ' Reached only for "N", "G", "H" and unlisted operations, and tells the screen to
            ' reload its checklist boxes. StrRet(0) is set to "-1" for all of these.
            StrRet(0) = "-1"
            ' The screen receives this task name through ColnEntVar in the serialized reply below.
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
    ''' Deletes a customer master record and its queued entries in one transaction. When
    ''' FnCusMstAppChk returns "-1", child records are checked first and any found stops the delete.
    ''' Otherwise the queue delete and FnDelCusMst run directly. The caller gets "-1" only when no
    ''' step lowered strCommitFld; otherwise it gets "0".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' CnSave is True only between BeginTransaction and the explicit commit or rollback. If an
        ' exception escapes in that window, Finally rolls back before closing.
        Dim CnSave As Boolean
        Try
            Dim strRtnApp(2), strout(2) As String
            Dim dsErr As DataSet
            Dim strerrmsg1, strMsgParam, strAppChk As String
            strRtnApp(0) = "-1"
            strout(0) = "-1"
            dsErr = New DataSet
            strAppChk = "-1"
            strCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Branch and customer IDs come from the first table of the class ds, and
            ' TBLCONTROLDEF, TBLCONTROL and CUS_tCusMst must also exist. The record value joins
            ' them, for example "B1" and "C7" give "B1|C7".
            StrBrId = ds.Tables(0).Rows(0)("BrId")
            strCusId = ds.Tables(0).Rows(0)("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
            strTblName = ds.Tables(0).TableName
            ' ScrMVal and MnuID are written into TBLCONTROL before the message is serialized on
            ' the next lines, so they go to FnDelCusMst as part of strXml.
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            CnSave = True
            strAppChk = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            If strAppChk = "-1" Then
                strRtnApp = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                If strRtnApp(0) <> "-1" Then
                    strCommitFld = "0"
                End If
                If strRtnApp(0) <> "-1" Then
                    dsErr = objTDll.FnXMLToDS(strRtnApp(1), "")
                    ' Each error row appends one localized validation message. strRtnApp(1) is
                    ' rewritten on every pass, so after the loop it holds the message with all
                    ' rows appended.
                    For IntVald = 0 To dsErr.Tables(0).Rows.Count - 1
                        strerrmsg1 = objTDll.FNReadResource(dsErr.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        strMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsErr.Tables(0).Rows(IntVald)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsErr.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strMsgParam, "")
                        strRtnApp(0) = "0"
                        strRtnApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next IntVald
                Else
                    ' Queued entries for this menu and record value are removed before the master
                    ' record, inside the same transaction. If a later step fails, the queue delete
                    ' is rolled back too.
                    strRtnApp = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If strRtnApp(0) <> "-1" Then
                        strCommitFld = "0"
                    End If
                    If strRtnApp(0) = "-1" Then
                        strRtnApp = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If strRtnApp(0) <> "-1" Then
                            strCommitFld = "0"
                        End If
                        If strRtnApp(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strRtnApp(0) = "-1"
                            strRtnApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' On a failed delete, the text returned by the data layer replaces
                            ' strerrmsg rather than being appended, so messages gathered earlier
                            ' in this call are dropped from the reply.
                            strerrmsg = strRtnApp(1)
                            strRtnApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        ' The "1" placed here does not reach the caller, because strout(0) is set
                        ' only from the commit flag below, which is already "0" on this path.
                        strRtnApp(0) = "1"
                        strRtnApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                strRtnApp = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If strRtnApp(0) <> "-1" Then
                    strCommitFld = "0"
                End If
                If strRtnApp(0) = "-1" Then
                    strRtnApp = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If strRtnApp(0) <> "-1" Then
                        strCommitFld = "0"
                    End If
                    If strRtnApp(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strRtnApp(0) = "-1"
                        strRtnApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = strRtnApp(1)
                        strRtnApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strRtnApp(0) = "1"
                    strRtnApp(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If
            ' StrCommitFld and strCommitFld are the same field, since Visual Basic names ignore
            ' case.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                CnSave = False
                strout(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                CnSave = False
                strout(0) = "0"
            End If
            ' The reply pairs the commit outcome with the XML built on whichever branch ran last.
            strout(1) = strRtnApp(1)
            Return strout

        Catch
            Throw
        Finally
            If CnSave = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try
            Dim LParam As New Collection
            Dim LData As New Collection
            Dim dsList As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' A null PrdID or an empty CUS_tShrAcctMst table gives "Manual". If the PrdID
                ' column is missing, strPrdId keeps the value left in the field by an earlier
                ' call.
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
                LParam.Add("@P_PrdID")
                LData.Add(strPrdId)
            End If
            ' FuncInitComp is called on ObjWELNONO before each FnRtnListItem call.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, LData, LParam)
            FnRtnListItem = objTDll.FnDSToXML(DsObj)
            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Reacts to a change in one screen control. TXTConstCode looks up the constitution,
    ''' CBOCustomerType rebuilds the member layout, and TXTPrdID validates the product and fills the
    ''' repatriation flag, share type and charge list. Status starts at "-1", so a control name that
    ''' matches none of these returns success with dsRtn unchanged apart from messages.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim dsConst As DataSet
        Dim strScrVal As String
        Dim Dspwd As DataSet
        Try
            Dim StrRetLcl(2) As String
            Dim strCustType As String
            Dim strCustId As String
            dsConst = New DataSet()
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' BrID, CusID and ConstCode in CUS_tCusMst and PrdID in CUS_tShrAcctMst are read for
            ' every event, so both tables need a row even when the event concerns only one of
            ' them.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
            Dim strConst As Object = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strConst <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strConst)
                ' An empty lookup result is treated as an unknown code and leads to the V002
                ' branch.
                If strLclRet(1) = "" Then strLclRet(0) = "0"
                '**Calling FntaskMember by passing archive customer information.
                If strLclRet(0) = "-1" Then
                    dsConst = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' "Individual" maps to "I" and any other constitution to "O". Fntask uses that
                    ' letter to show the personal-detail controls or hide their rows.
                    If dsConst.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strCustType = "I"
                    Else
                        strCustType = "O"
                    End If
                    ' ConstypeHdn keeps the constitution type in the message, so the later
                    ' TXTPrdID event can rebuild the same I/O choice without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsConst.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run before Fntask, because it removes and recreates
                    ' TBLOMTASK and would discard rows Fntask added. When CustomerType is neither
                    ' value, Fntask appends to the TBLOMTASK already in the message, so that table
                    ' must already have its columns.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", strCustType)
                Else
                    Dim strMsgID As String
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgID = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID, "")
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
                ' The customer-type event always passes "I", so it shows the personal-detail
                ' controls whatever the stored constitution is.
                Fntask(dsRtn, "", "I")
            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    'Calling Fntask for Enabling and Disabling the Controls based on the product type
                    Dim dsBrType As New DataSet
                    ' When the lookup returns a table, its first row must exist. HasRepatriate
                    ' goes into WhetherRepatriate, which FntaskMember then tests for "Yes".
                    dsBrType = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                    If dsBrType.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsBrType.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsBrType.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strCustType = "I"
                        Else
                            strCustType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", strCustType)
                    End If
                    Dim dsCharge As DataRow
                    Dim strfield As String
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' The string status is compared with the number -1, so Visual Basic converts
                    ' it and "-1" matches.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        ' ChargeId is cleared first, so a repeated product event does not append
                        ' to the list left by the previous one.
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            ' Charge IDs replace ChargeId with "|" between them and none
                            ' after the last, e.g. rows "C1", "C2", "C3" give "C1|C2|C3". The Count
                            ' = 1 test adds nothing beyond the last-row test, because a single row
                            ' is also the last.
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsCharge = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dsCharge("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dsCharge = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dsCharge("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    ' A valid product reports success even when no charge IDs were found.
                    strLclRet(0) = "-1"
                Else
                    Dim strMsgID As String
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)

                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgID = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' Element 1 is rebuilt here from dsRtn, so the message texts stored in strLclRet(1) by
            ' the error branches reach the screen only through strerrmsg inside this XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)


            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends one TBLOMTASK row for each of the same 17 controls, with flags in the order enable,
    ''' visible, read-only, row-hide and clear. Editable mode with "I" shows them enabled, while
    ''' editable with another letter hides their rows. Read-only mode with "I" shows them read-only,
    ''' and read-only with another letter makes them read-only with hidden rows. The DataSet is a
    ''' reference, so the caller's object receives the rows.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            'Purpose:To initialize the Page oject Based/EventBased on Operation Tag
            Dim blnrowexist As Boolean
            Dim strSql As String
            blnrowexist = False
            ' "U" and "H" are the only modes turned into "ReadOnly". Every other value, including
            ' the default "", takes the editable branch.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' "AM" first adds enabled, visible, read-only rows for the constitution and product
            ' fields, then still falls into the editable branch below.
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)

            End If
            If strmode <> "ReadOnly" Then

                '******************Member Detail*********************
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                Else

                    FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                End If
            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)

                Else
                    FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)

                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch, then adds rows for the account controls. "Mem" shows them,
    ''' with the six repatriation controls shown only when WhetherRepatriate is "Yes". "NonMem"
    ''' hides the rows of a fixed list of 11 controls in every mode. Any other customer type leaves
    ''' the table with just its blank first row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnrowexist As Boolean
            Dim dtc As DataColumnCollection
            Dim dr As DataRow
            blnrowexist = False
            ' DataTableCollection.Remove throws if no table has this name, so the incoming DataSet
            ' must already contain TBLOMTASK.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This blank row stays first. Every FnTaskGroup call below passes IsNewDataRow True
            ' and adds its own row after it. For example, with one blank row, the first call
            ' computes index 1, finds Count 1, and appends.
            dr = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            dtc = ds.Tables("TBLOMTASK").Columns
            With dtc
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With

            Dim strmemTyp As String = ""
            ' Maps "Mem" to showing and "NonMem" to hiding the member details. Any other value,
            ' including the default "", matches neither branch below.
            If strCusType = "Mem" Then : strmemTyp = "ShowMemDet" : ElseIf strCusType = "NonMem" Then : strmemTyp = "HideMemDet" : Else : strmemTyp = "" : End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmemTyp = "ShowMemDet" Then
                If strmode = "ReadOnly" Then

                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' The repatriation controls follow WhetherRepatriate. "Yes" makes them visible
                    ' but disabled in read-only mode, and any other value hides their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If

                Else

                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        ' Outside read-only mode the repatriation controls stay enabled but have
                        ' their rows hidden, so they reappear usable if the flag later becomes
                        ' "Yes".
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    End If

                End If
            ElseIf strmemTyp = "HideMemDet" Then
                FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose. When GetCurrentValue returns "",
    ''' the sequence is first set up by InitializeSeqProperties and the prefix and suffix are passed
    ''' to GetNextValue. Otherwise strlocation is passed and the prefix and suffix are not used. The
    ''' result is the "Value" cell of the first row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim CurId As String
            Dim NextId As String
            With objseq
                CurId = .GetCurrentValue(strUnqID, Purpose, "")
                If CurId = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    NextId = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    FnSeqNoGen = objTDll.FnXMLToDS(NextId, "").Tables(0).Rows(0).Item("Value")
                Else
                    NextId = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = objTDll.FnXMLToDS(NextId, "").Tables(0).Rows(0).Item("Value")
                End If
            End With

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills one TBLOMTASK row. With IsNewDataRow True, a row is appended. With False, the last row
    ''' is overwritten, which throws on an empty table because the index would be -1. For example,
    ''' with 3 rows, False writes row 2, while True computes index 3 and adds a fourth row.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                           Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
                           Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
                           Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            'Parameter
            'dsTask     - Class level TBLOMTASK dataset
            'CtlID      - CTL ID
            'yEnable    - 'y/Y' to Enable else ""
            'yVisible   - 'y/Y' to Visible else ""
            'yReadOnly  - 'y/Y' to ReadOnly else ""
            'FocusToCtlID  - Foucus to given Ctl ID

            'Purpose : To fill the dataset TBLOMTASK dataset
            'Input Params : TBLOMTASK Dataset, ctlID, flags and Foucs column
            Dim intRowNum As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                intRowNum = intRowNum + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowNum Then
                    Dim dr As DataRow
                    dr = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("CTLID") = CtlID

            ' An omitted Char parameter is Nothing, which for Char is the zero character, so it is
            ' stored as "". The "y" and "n" strings passed by the callers arrive as the characters
            ' y and n.
            If (Not yRnEnable = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("ENABLE") = yRnEnable
            Else : dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("ENABLE") = "" : End If

            If (Not yRnVisible = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("VISIBLE") = yRnVisible
            Else : dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("VISIBLE") = "" : End If

            If (Not yRnReadOnly = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("READONLY") = yRnReadOnly
            Else : dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("READONLY") = "" : End If

            If (Not yRnRowHide = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("ROWHIDE") = yRnRowHide
            Else : dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("ROWHIDE") = "" : End If

            If (Not yRnClearCtl = Nothing) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("CLEARCTL") = yRnClearCtl
            Else : dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("CLEARCTL") = "" : End If

            ' Visual Basic compares a Nothing string as equal to "", so both an omitted and an
            ' empty focus target store "".
            If (Not (FocusToCtlID = Nothing)) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("FOCUSTOCTRL") = FocusToCtlID
            Else : dsTask.Tables("TBLOMTASK").Rows(intRowNum).Item("FOCUSTOCTRL") = "" : End If

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next value for strPurpose and branch, then hands it to SetNextValue. If that
    ''' reply's Changed column is not "0", its Value is returned instead. When the first reply has
    ''' no table or no rows, the function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strNextVal As String
        Dim dsAutoNo As DataSet
        Dim dsSetVal As DataSet
        Try

            dsAutoNo = New DataSet
            dsSetVal = New DataSet
            With objseq
                dsAutoNo = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsAutoNo.Tables.Count > 0 Then
                    If (dsAutoNo.Tables(0).Rows.Count > 0) Then
                        strNextVal = dsAutoNo.Tables(0).Rows(0)("Value")
                        dsSetVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strNextVal, strPurpose, "", strBrID), "")
                        If (dsSetVal.Tables(0).Rows(0)("Changed") <> "0") Then
                            strNextVal = dsSetVal.Tables(0).Rows(0)("Value")
                        End If
                        Return strNextVal
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value without the SetNextValue step. It assumes the reply has at least one
    ''' table, and an empty table makes it return Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim strNextVal As String
        Dim dsAutoNo As DataSet
        Dim dsSetVal As DataSet
        Try

            dsAutoNo = New DataSet
            dsSetVal = New DataSet
            With objseq
                dsAutoNo = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If (dsAutoNo.Tables(0).Rows.Count > 0) Then
                    strNextVal = dsAutoNo.Tables(0).Rows(0)("Value")
                    Return strNextVal
                End If
            End With
        Catch
            Throw
        Finally
        End Try
    End Function
    'function to accept the Xml string which contains Address item Details and convert the same in dataset
    'and accept address changes into Existing dataset  using ds Merger

    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsadd As New DataSet
            Dim OUTstr As String
            Dim DtAddDs As New DataTable
            Dim strAppChk(2) As String
            dsadd = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' A "0" from FnChkApprv leads to the auto-approved values (approver "Auto",
                ' APPROVE "Y"). Any other result leaves the record unapproved with SENDTOEDIT "Y".
                strAppChk = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppChk(0) = "0" Then
                    FnAssignToDS(dsadd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsadd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsadd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these "" calls only make sure the
                    ' columns exist and leave any values already in the rows unchanged.
                    FnAssignToDS(dsadd, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsadd, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsadd, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                FnAssignToDS(dsadd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsadd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsadd, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsadd, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsadd, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strAppChk = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAppChk(0) = "0" Then
                    FnAssignToDS(dsadd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsadd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsadd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' When approval does not come from FnChkApprv, only the decision flags are
                    ' set, and LSTAPPRVDBY and LSTAPPRVDDT are not touched.
                    FnAssignToDS(dsadd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsadd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsadd, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsadd, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsadd, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsadd, "SUBID", SubID, "ITEMDET")

            End If
            FnAssignToDS(dsadd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsadd, "CRTDDT", AccessdDt, "ITEMDET")
            OUTstr = objTDll.FnXMLInAttrFrmt(dsadd)

            Return OUTstr
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Ensures a string column named ItmName exists, then writes ItmVal into every row unless
    ''' ItmVal is empty. TblNumber is a String, so Tables looks it up by name, and the default "0"
    ''' means a table named "0", not the first table.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim i As Integer
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString()
                    End If
                Next
            Else
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString()
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column without checking for it first, so a column that already exists makes
    ''' Columns.Add throw. Only row 0 is written, so the first table needs at least one row.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same effect as FnAssignToDS, but it looks for the column by walking ColumnName values
    ''' itself. Empty strItmVal leaves the rows unchanged, and StrTblNum is likewise a table name.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim i As Integer
        Dim blnexist As Boolean = False
        Try
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnexist = True
                    Exit For
                End If
            Next
            If blnexist = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString()
                End If
            Next
        Catch
            Throw
        Finally
        End Try
    End Function

End Class
End Namespace
