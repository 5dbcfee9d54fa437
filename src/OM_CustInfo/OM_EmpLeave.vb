Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Math
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo

Imports WELNONO.BR_CustInfo
Imports WELNONO.OM_CommonMaster
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_Reports
Imports WELNONO.BR_Reports

Namespace OM_CustInfo
''' <summary>
''' Each public entry point turns the screen XML into ColnEntVar and DataSets, opens a connection
''' keyed by strUnqID, does its work through the data-access objects, and closes the connection in
''' Finally. Most working values live in the fields below rather than in locals. Every call
''' overwrites them, so calls on one instance share state: a field one method sets can be read by
''' the next call. Responses are usually a string array whose element 0 is a status code and whose
''' element 1 is the screen XML built by FuncSetXMLString.
''' </summary>
Public Class OM_EmpLeave

    ''' <summary>
    ''' FnFetchFrmDB uses objUnAuth for its "U" branch, while FnSetToDB and FnDeleteFrmDB use the
    ''' second TTUnAuthorized instance, objuna.
    ''' </summary>
    Private objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Private objBL As New BL_CustInfo.clsBL_CustomerMaster
    Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Private objdal As New DAL_CustInfo.clsDAL_EmpLeave
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connections and transactions are addressed by the strUnqID string rather than by an object,
    ''' so every create, begin, commit, rollback and close on this instance must use the same key
    ''' that FnAssgnEvToStr built.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence-number source shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum, which all read
    ''' its values back as XML and parse them with FnXMLToDS.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Private objadd As New DAL_Address

    ''' <summary>
    ''' FuncGetXMLString fills this with the event values that FnAssgnEvToStr reads (evMnuId,
    ''' evUsrId and so on), and FuncSetXMLString reads it again when the reply XML is built.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    ''' <summary>
    ''' Record key read from HDU_PK_ID in the "U" branch of FnFetchFrmDB and passed to FnGETUnAuth.
    ''' </summary>
    Private strKeyID As String
    Private strRtn(1) As String
    Private _ParentXML As String
    Private strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    ''' <summary>
    ''' strCrtdBy, StrMnuId and strCrtdDtTime are set by FnAssgnEvToStr and also form strUnqID;
    ''' strerrmsg1 holds a single resource message before it is parameterised.
    ''' </summary>
    Private strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove As String
    ''' <summary>
    ''' StrCommitFld is the commit switch in FnSetToDB and FnDeleteFrmDB: it starts as "-1", any
    ''' failing step sets it to "0", and only "-1" leads to a commit. strerrmsg accumulates the
    ''' message XML that goes into each reply.
    ''' </summary>
    Private strPKID, StrBrId, strchecksum, StrCommitFld, stradd, strCrtdDtTime, strerrmsg As String
    Private strlang As String
    Private strTblName As String
    ''' <summary>
    ''' Operation tag from evOprtnTag; FnSetToDB and FnFetchFrmDB choose their branch from it.
    ''' </summary>
    Private strOPRTN As String
    ''' <summary>
    ''' Connection key: user id, menu id and event date-time joined, with every space removed. For
    ''' example "ab", "12" and "x y" give "ab12xy".
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Screen key passed to the unauthorised-record and draft calls; its format depends on the
    ''' branch that sets it.
    ''' </summary>
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm As String
    Private StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    Private StrDispFld As String
    Private strCusId As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    ''' <summary>
    ''' Set to "Y" while a draft or reject transaction in FnSetToDB is open and set back to "N" once
    ''' it is committed or rolled back, so the Finally block rolls back only a transaction that was
    ''' left open.
    ''' </summary>
    Private strtxnflag As String
    Private strScrID As String
    ''' <summary>
    ''' These receive the Boolean results of creating a connection and beginning a transaction.
    ''' </summary>
    Private tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' dsRtn is the main parsed copy of the incoming screen XML. ds is the copy that FnAssgnEvToStr
    ''' fills and that some branches serialise or answer from instead of dsRtn.
    ''' </summary>
    Private dsRtn, dsBy, ds, DsSel, dss, dsdraft As New DataSet
    Private dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc As New DataSet
    Private dssnew, dssupd, dsreturn As New DataSet

    Private DRW, dradd As DataRow
    ''' <summary>
    ''' StrRet is the reply array for FnSetToDB and FnFetchFrmDB: element 0 is the status ("-1"
    ''' success, "0" failure, "1" validation), element 1 the reply XML. Because it is a field, a
    ''' branch that does not assign it returns whatever the previous call left.
    ''' </summary>
    Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2) As String
    ''' <summary>
    ''' strLclRet receives the result of most data-access calls and is also returned directly by
    ''' several methods, so a caller that keeps the array sees it change on the next call.
    ''' </summary>
    Private Ret(2), RetDesc(2), strLclRet(2), strLclRetn(2), strAppRet(2) As String
    Private StrSelChkLstItems() As String
    ''' <summary>
    ''' inti indexes the charge rows in FnCallFrmUIEvent; IntVald indexes the child-record messages
    ''' in FnDeleteFrmDB.
    ''' </summary>
    Private inti, IntVald As Integer

#Region "Store"
    ''' <summary>
    ''' Parses the event values and the screen data, opens and closes a connection, and returns "-1"
    ''' with the screen XML rebuilt from dsRtn and any messages. The ds declared here is a local and
    ''' shadows the field, so the field ds is not refreshed by this call.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim _StrRet(2) As String
            ' The DataSet name is set before FnAssgnEvToStr fills it with the parsed screen
            ' tables.
            ds.DataSetName = "DETAIL"
            ' This must come first because it sets strconn and strUnqID, which the connection
            ' calls below depend on.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            ' Status "-1" is returned unconditionally; this method reports no failure code other
            ' than by throwing.
            _StrRet(0) = "-1"
            _StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return _StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "dal"
    ''' <summary>
    ''' Computes leave days through FnCalLvDays for one employee, leave type and date. It uses
    ''' strUnqID and strconn from the last FnAssgnEvToStr call on this instance, so an earlier entry
    ''' point must have parsed a request first. The result is the shared strLclRet array itself.
    ''' </summary>
    Public Function FnLvCalculation(ByVal StrEmpno As String, ByVal StrLvtype As String, ByVal StrDate As String) As String()
        Dim dss As New DataSet
        tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

        Try
            strLclRet = objdal.FnCalLvDays(strUnqID, StrEmpno, StrLvtype, StrDate)
        Finally
            ' Closing in Finally releases the connection even when the data-access call throws;
            ' the exception still reaches the caller.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
        Return strLclRet
    End Function
    ''' <summary>
    ''' Same connection pattern as FnLvCalculation, but it calls FnChkCLLeave; it has the same
    ''' dependence on strUnqID and strconn from an earlier request and the same shared result array.
    ''' </summary>
    Public Function FnLvCheck(ByVal StrEmpno As String, ByVal StrLvtype As String, ByVal StrDate As String) As String()
        Dim dss As New DataSet
        tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
        Try
            strLclRet = objdal.FnChkCLLeave(strUnqID, StrEmpno, StrLvtype, StrDate)
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
        Return strLclRet
    End Function
    Public Property ParentScrId() As String 'Added On 230609
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

#Region "ClientToServer"
    ''' <summary>
    ''' FnSetToDB overwrites the backing field with evScrId from the request, so a value set here
    ''' lasts only until the next save.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal Value As String)
            _ParentMnuId = Value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Parses the XML into DS and into the ColnEntVar field, reads the connection string, and
    ''' copies each event value into its field. The Coln argument is not used; the method always
    ''' writes to ColnEntVar. No value is returned, so callers rely only on the fields it sets.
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
            ' The key joins user, menu and date-time so that each request gets its own connection
            ' entry in objtxn; the spaces are then removed from the joined string.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
#Region "LeaveUpdation"
    ''' <summary>
    ''' Saves the leave record according to strOPRTN. "NC"/"GC" insert it, "MC" updates it,
    ''' "NF"/"GF" insert or update a draft, "A" approves and "R" rejects. Each branch runs in its
    ''' own ReadCommitted transaction on strUnqID and commits only when its steps report "-1". The
    ''' Finally block rolls back when strtxnflag is still "Y" and always closes the connection.
    ''' StrRet(0) carries the status and StrRet(1) the reply XML.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim DsErr, Dtl, dsDP, dsTmp As DataSet
        Dim strFlag As String
        Dim objBRVal As WELNONO.BRValidation.ClsBRValidation
        Dim objDALBusnVal As clsDALBusnValidation
        Dim StrEmpNo, StrEmp, StrLvID, strBusnsDt, strUsrId As String
        Dim strInsXml, strUpdXml, strAppXml As String
        Dim strRejRet() As String
        Dim strAppFlg, strEditFlg As String
        Try
            DsErr = New DataSet
            Dtl = New DataSet
            dsDP = New DataSet
            dsTmp = New DataSet
            strFlag = "0"
            objBRVal = New WELNONO.BRValidation.ClsBRValidation
            objDALBusnVal = New clsDALBusnValidation
            ' Reset on every call, because the field can still hold "0" from an earlier failed
            ' save.
            StrCommitFld = "-1"
            ' FnAssgnEvToStr fills the field ds and the event fields; the second parse fills
            ' dsRtn, which the branches read.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These lookups need SAM_tEmpLeave and TBLCONTROLDEF to have a row 0. A missing table
            ' or row throws before any connection is opened.
            StrBrId = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BranchId")
            StrEmpNo = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' Default screen key is BranchId|EmpNo, e.g. "B1|E7". The insert branch replaces it
            ' with the four-part key EmpNo|DEmpNo|BranchId|LeaveID, e.g. "E7|D3|B1|L9", which is
            ' the same order the reject branch builds.
            strScrMnVal = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BranchId") + "|" + dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EmpNo")
            strTblName = dsRtn.Tables(0).TableName
            ' The screen id from the request decides whether the insert branch touches the
            ' unauthorised-record store at all; an empty value skips that step.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrEmp = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EmpNo")
            StrLvID = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("LeaveID")
            strUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The operating branch for unauthorised-record and draft calls is fixed at "1" here,
            ' replacing the evBrId value that FnAssgnEvToStr stored.
            StrOprBrId = "1"
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' strXml is replaced by the serialised field ds; this text, not the original request,
            ' is what FnInsertUnAuth stores.
            strXml = objTDll.FnDSToXML(ds)
            ' Insert path. The unauthorised-record step and the master insert share one
            ' transaction, so a failure in either rolls back both.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strScrMnVal = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EmpNo") + "|" + dsRtn.Tables("SAM_tEmpLeave").Rows(0)("DEmpNo") + "|" + dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BranchId") + "|" + dsRtn.Tables("SAM_tEmpLeave").Rows(0)("LeaveID")
                strInsXml = objTDll.FnDSToXML(dsRtn)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' When an unauthorised record is looked up and the lookup returns "0", one is
                ' inserted. Any final result other than "-1" sets StrCommitFld to "0". If the
                ' lookup itself returns "-1", no insert is made and the commit flag is unchanged.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrEmp, strUsrId, strBusnsDt, strXml)
                    If Ret(0) <> "-1" Then StrCommitFld = "0"
                End If
                ' The master insert runs even when the unauthorised step failed; the outcome is
                ' settled only by the checks below.
                strLclRet = objdal.FnInsLeaveMst(strUnqID, StrEmpNo, StrBrId, StrLvID, strInsXml)
                ' Commit needs the insert to return "-1" or "1" and the commit flag to be intact.
                ' An insert result of "0" gets the duplicate message. Any other result, or "-1"
                ' after a failed unauthorised step, falls to the generic error. For example,
                ' unauthorised step "0" and insert "-1" goes to the Else branch, E001 and
                ' rollback.
                If (strLclRet(0) = "-1" Or strLclRet(0) = "1") And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                ElseIf strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    ' This assignment replaces, rather than appends to, the messages gathered so
                    ' far.
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>AlReady Exists</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' The branch returns here after ending its own transaction; it never sets
                ' strtxnflag, so its Finally only closes the connection.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' Update path: only "-1" from FnUpdateLVMst commits with message P001. Any other
            ' result rolls back and reports under ID P020 with the P006 resource text.
            If strOPRTN = "MC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strUpdXml = objTDll.FnDSToXML(dsRtn)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strLclRet = objdal.FnUpdateLVMst(strUnqID, StrEmpNo, StrBrId, StrLvID, strUpdXml)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' New draft. It is stored under BranchId|EmpNo with the XML of dsRtn and the creator
            ' and timestamp from the event fields.
            If strOPRTN = "NF" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The flag marks the open transaction, so an exception before the commit or
                ' rollback below is rolled back by Finally.
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then StrCommitFld = "0"
                ' The same commit-flag test is made twice: first to choose the message and status,
                ' then to end the transaction and clear the flag.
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
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(ds)
                strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then StrCommitFld = "0"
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
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' CInt accepts a numeric key string such as "12" and throws on non-numeric text,
                ' which sends control to Catch before any commit.
                objdal.FnDelAuthRec(strUnqID, CInt(strPKID))
                strAppXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnAppLeave(strUnqID, StrEmpNo)
                If strLclRet(0) <> "-1" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If
                ' Commit happens only after FnAppLeave returned "-1"; the reply then reports P003
                ' with status "-1".
                objtxn.FuncCommitTransaction(strUnqID)
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "R" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strtxnflag = "Y"
                strRejRet = objuna.FnReject(strUnqID, StrMnuId, StrEmpNo + "|" + dsRtn.Tables("SAM_tEmpLeave").Rows(0)("DEmpNo") + "|" + StrBrId + "|" + StrLvID, StrOprBrId)
                ' On "-1" from FnReject the status follows StrCommitFld, which is still "-1" here
                ' unless something earlier changed it. On failure the status is the code FnReject
                ' returned, and the transaction is rolled back.
                If strRejRet(0) = "-1" Then
                    strAppFlg = "R"
                    strEditFlg = "N"
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                Else
                    StrCommitFld = "0"
                    StrRet(0) = strRejRet(0)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
            End If
            ' Reached by the draft and reject branches and by any unrecognised tag. With an
            ' unrecognised tag no branch assigns StrRet(0), so it keeps the value from the
            ' previous call.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only a transaction still marked open by the draft or reject branches; the
            ' connection is closed in every case.
            If strtxnflag = "Y" Then objtxn.FuncRollbackTransaction(strUnqID)
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Runs the child-approval check for the branch, product and account in CUS_tCusMst and
    ''' CUS_tShrAcctMst row 0. The outcome is written into the caller's strLclRet array passed
    ''' ByRef, which shadows the field of the same name. The function has no Return statement, so
    ''' callers must read the array, not the return value.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim strChldRet(2) As String
            ''number of records in sub return group
            Dim rcount, i As Integer
            Dim dschld As DataSet
            Dim strDisp As String
            Dim strBusDate, stDate As String
            ' The business date comes from ColnEntVar, so an earlier FnAssgnEvToStr on this
            ' instance must have parsed the request.
            strBusDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' These assignments overwrite the shared StrBrId and strPrdId fields that later calls
            ' on the instance also use.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            ' stDate receives the AcctID value and is passed as that argument to the data-access
            ' check.
            stDate = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")

            strChldRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, stDate, strBusDate)
            ' A failure code already present in the incoming array seeds strerrmsg, so the child
            ' messages below are appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            ''if returns approval pending msg
            dschld = New DataSet
            If strChldRet(0) = "0" Then
                dschld = objTDll.FnXMLToDS(strChldRet(1))
                ' rcount is the last row index; with zero rows the loop does not run and strLclRet
                ' keeps its incoming values.
                rcount = dschld.Tables(0).Rows.Count - 1
                For i = 0 To rcount
                    strLclRet(0) = strChldRet(0)
                    strerrmsg1 = objTDll.FNReadResource(dschld.Tables(0).Rows(i)("ERRORNO"), strlang, "MSG")
                    ' Each row's VALUE is substituted into the localised text of its ERRORNO. With
                    ' two rows, both messages end up accumulated in strLclRet(1).
                    strDisp = clsXMLMessage.FnAssgnMsgParam(dschld.Tables(0).Rows(i)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dschld.Tables(0).Rows(i)("ERRORNO"), "ERROR", strDisp)
                    strLclRet(1) = strerrmsg
                Next i
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to strOPRTN, with no transaction. "M"/"V" load the leave
    ''' detail grid. "N" prepares a new record: eligibility for "PL", balance days and a generated
    ''' LeaveID. "U" reloads a pending record from the unauthorised store. "G" returns StrRet as it
    ''' stands. The connection is closed in Finally on every path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsTmp As DataSet
        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These reads run before the connection opens and need SAM_tEmpLeave row 0 to have
            ' every named column; a missing one throws.
            StrBrId = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BranchId")
            strCusId = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EmpNo")
            Dim StrLtyp As String = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("LevTyp")
            Dim StrBal As String = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BalDt")
            Dim StrMDate As String
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BranchId") + "|" + dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EmpNo")
            Dim strLvId As String = dsRtn.Tables("SAM_tEmpLeave").Rows(0)("LeaveID")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Or strOPRTN = "V" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' FnSelLVDetl returns "-1" when detail rows were found, with the rows as XML in
                ' element 1.
                strLclRet = objdal.FnSelLVDetl(strUnqID, strCusId, StrBrId, strLvId)
                If strLclRet(0) = "-1" Then
                    Dim dtrecurr As New DataSet
                    Dim dscusdetl As New DataSet
                    Dim dsLvDetl As New DataSet
                    dsLvDetl = objTDll.FnXMLToDS(strLclRet(1))
                    ' The table named TBLCONTROL is discarded on the next line; the unnamed
                    ' replacement is later added to ds and takes a default name from the
                    ' collection, so it does not collide with the existing TBLCONTROL table.
                    Dim dtCusdtl As New DataTable("TBLCONTROL")
                    dtCusdtl = New DataTable
                    dtCusdtl.Columns.Add("LevGrd_GrdXml", Type.GetType("System.String"))
                    Dim DRalias As DataRow
                    DRalias = dtCusdtl.NewRow()
                    dtCusdtl.Rows.Add(DRalias)
                    Dim dtCusalias As New DataTable
                    Dim dsCusAlias As New DataSet
                    ' The table is copied because a DataTable can belong to only one DataSet, and
                    ' the copy is renamed ITEMDET inside NewDataSet before being formatted.
                    dtCusalias = dsLvDetl.Tables(0).Copy
                    dsCusAlias.Tables.Add(dtCusalias)
                    dsCusAlias.Tables(0).TableName = "ITEMDET"
                    dsCusAlias.DataSetName = "NewDataSet"
                    dtCusdtl.Rows(0)("LevGrd_GrdXml") = objTDll.FnXMLInAttrFrmt(dsCusAlias)
                    ' ds must already have TBLCONTROL with a LevGrd_GrdXml column and a row 0, or
                    ' this assignment throws; the grid XML is written both here and into the added
                    ' table.
                    ds.Tables("TBLCONTROL").Rows(0)("LevGrd_GrdXml") = objTDll.FnXMLInAttrFrmt(dsCusAlias)

                    ds.Tables.Add(dtCusdtl)
                End If

                ' A "0" lookup yields message V017 and status "1". The reply for this branch is
                ' built from the field ds, not dsRtn.
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
                ' Any result other than "0", including an unexpected code, is reported as "-1"
                ' with whatever ds now holds.
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return strLclRet

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' "LVID" is the prefix of the new leave id and also the sequence purpose; a next
                ' value of "25" gives "LVID25".
                StrMDate = "LVID"
                ' Only leave type "PL" checks eligibility. If FnPLElgble returns anything but
                ' "-1", the Else branch computes balances and the id exactly as for other types.
                If StrLtyp = "PL" Then
                    strLclRet = objdal.FnPLElgble(strUnqID, strCusId, StrLtyp, StrBal)
                    If strLclRet(0) = "-1" Then
                        Dim DTmp As New DataSet
                        DTmp = objTDll.FnXMLToDS(strLclRet(1))
                        ' Only a first cell of exactly "N" blocks the leave; the reply then
                        ' carries the fixed message and status "0", and no id is generated.
                        If DTmp.Tables(0).Rows(0)(0) = "N" Then
                            Dim strmsga As String
                            strmsga = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>You Are Not Eligible</MSGVALUE></Process></ERRMSG>"
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strmsga)
                        Else
                            strLclRet = objdal.FnCalLvDays(strUnqID, strCusId, StrLtyp, StrBal)
                            If strLclRet(0) = "-1" Then
                                DTmp = objTDll.FnXMLToDS(strLclRet(1))
                                ' The balance query's first row supplies BalDays from column 0 and
                                ' BalFrcDays from column 1; if the query fails, both fields keep
                                ' their incoming values.
                                dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BalDays") = DTmp.Tables(0).Rows(0)(0)
                                dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BalFrcDays") = DTmp.Tables(0).Rows(0)(1)
                            End If
                            ' FnGetAutoNum reads the next "LVID" sequence value with an empty
                            ' branch argument, and the prefix is prepended.
                            dsRtn.Tables("SAM_tEmpLeave").Rows(0)("LeaveID") = StrMDate + Me.FnGetAutoNum(strUnqID, "LVID", "")
                            dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EncshAmt") = 0

                            ' StrRet is filled only when the branch lookup returns "-1"; otherwise
                            ' this branch returns whatever StrRet held from an earlier call. The
                            ' lookup's data is not merged into dsRtn.
                            RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                            If RetDesc(0) = "-1" Then
                                StrRet(0) = "-1"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                            End If
                        End If
                    Else
                        strLclRet = objdal.FnCalLvDays(strUnqID, strCusId, StrLtyp, StrBal)
                        If strLclRet(0) = "-1" Then
                            dsTmp = New DataSet
                            dsTmp = objTDll.FnXMLToDS(strLclRet(1))
                            dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BalDays") = dsTmp.Tables(0).Rows(0)(0)
                            dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BalFrcDays") = dsTmp.Tables(0).Rows(0)(1)
                        End If
                        dsRtn.Tables("SAM_tEmpLeave").Rows(0)("LeaveID") = StrMDate + Me.FnGetAutoNum(strUnqID, "LVID", "")
                        dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EncshAmt") = 0

                        RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                        If RetDesc(0) = "-1" Then
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                        End If
                    End If
                Else
                    strLclRet = objdal.FnCalLvDays(strUnqID, strCusId, StrLtyp, StrBal)
                    If strLclRet(0) = "-1" Then
                        Dim dsret As New DataSet
                        dsret = objTDll.FnXMLToDS(strLclRet(1))
                        dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BalDays") = dsret.Tables(0).Rows(0)(0)
                        dsRtn.Tables("SAM_tEmpLeave").Rows(0)("BalFrcDays") = dsret.Tables(0).Rows(0)(1)
                    End If
                    dsRtn.Tables("SAM_tEmpLeave").Rows(0)("LeaveID") = StrMDate + Me.FnGetAutoNum(strUnqID, "LVID", "")
                    dsRtn.Tables("SAM_tEmpLeave").Rows(0)("EncshAmt") = 0

                    RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                    If RetDesc(0) = "-1" Then
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    End If
                End If

            ElseIf strOPRTN = "G" Then
                ' Returns the field array unchanged, without reading anything.
                Return StrRet
            ElseIf strOPRTN = "U" Then
                ' The stored record comes back as XML whose first table's first cell is itself the
                ' saved screen XML, hence the two FnXMLToDS steps.
                Dim dsunauth As New DataSet
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                If strRtn(0) = "-1" Then
                    ds = New DataSet
                    dsunauth = objTDll.FnXMLToDS(strRtn(1))
                    ds = objTDll.FnXMLToDS(dsunauth.Tables(0).Rows(0)(0))
                    ' The requested key is written back into the reloaded data, so the reply
                    ' carries the key that was asked for.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID

                    ds.Tables("SAM_tEmpLeave").Rows(0)("DEmpNo") = ds.Tables(0).Rows(0)("DEmpNo")
                    ds.Tables("SAM_tEmpLeave").Rows(0)("EmpNo") = ds.Tables(0).Rows(0)("EmpNo")

                    ds.Tables("SAM_tEmpLeave").Rows(0)("BranchID") = ds.Tables(0).Rows(0)("BranchID")

                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                End If
                ' Any result other than "-1" reports V017 with status "1"; the reply is built from
                ' ds, which is unchanged on that path.
                If strRtn(0) <> "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return strLclRet
            ElseIf strOPRTN = "H" Then
            End If


            ' Reached by "N", "H" and any unrecognised tag.
            Return StrRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a record and its unauthorised entries in one transaction. When FnCusMstAppChk
    ''' returns "-1", a child-record check runs first and any child rows block the delete with one
    ''' validation message per row. It returns a local array: element 0 says only whether the
    ''' transaction committed ("-1") or rolled back ("0"), and element 1 carries the reply XML.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim tranmode As Boolean
        ' This local StrRet shadows the field, so this method does not disturb the array FnSetToDB
        ' and FnFetchFrmDB return.
        Dim StrRet(2) As String
        Dim StrRetSer(2) As String
        Dim dsTran As DataSet
        Dim strResMsg As String
        Dim StrErr As String
        Dim strDisp As String
        Try
            StrRet(0) = "-1"
            StrRetSer(0) = "-1"
            dsTran = New DataSet
            StrErr = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Table 0 of ds must hold BrId and CusID in row 0, and TBLCONTROL and CUS_tCusMst must
            ' exist, or these lines throw before the connection opens.
            StrBrId = ds.Tables(0).Rows(0)("BrId")
            strCusId = ds.Tables(0).Rows(0)("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The screen key BranchId|CusID, e.g. "B1|C5", is stamped into TBLCONTROL and passed
            ' to FnDelUnAuthRecs.
            strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' The serialised ds, not the original request text, is what FnDelCusMst receives.
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            ' tranmode marks the open transaction so that Finally rolls it back if anything throws
            ' before the commit or rollback below.
            tranmode = True

            StrErr = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            ' Only a "-1" result triggers the child-record check; any other result goes straight
            ' to deleting.
            If StrErr = "-1" Then
                ''Second level check
                StrRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                If StrRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrRet(0) <> "-1" Then
                    dsTran = objTDll.FnXMLToDS(StrRet(1))
                    ' StrRet(1) is rebuilt on each pass, so after the last row it holds every
                    ' message appended so far; zero rows leave it as the check returned it.
                    For IntVald = 0 To dsTran.Tables(0).Rows.Count - 1
                        strResMsg = objTDll.FNReadResource(dsTran.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        strDisp = clsXMLMessage.FnAssgnMsgParam(dsTran.Tables(0).Rows(IntVald)("VALUE"), strResMsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsTran.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strDisp)
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' Unauthorised entries are removed before the master record, and both share
                    ' the transaction, so a failure in either rolls back both.
                    StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If StrRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' On a failed master delete, the data-access result text replaces the
                            ' messages gathered so far.
                            strerrmsg = StrRet(1)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        ' A failed unauthorised-entry delete reports E001 with status "1".
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        StrRet(0) = "1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

            Else
                ' Same delete sequence as above, run without the child-record check.
                StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If StrRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrRet(0) = "-1" Then
                    StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrRet(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrRet(0) = "1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If
            ' The commit decision rests only on StrCommitFld; clearing tranmode afterwards stops
            ' Finally from ending the transaction a second time.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                tranmode = False
                StrRetSer(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                tranmode = False
                StrRetSer(0) = "0"
            End If
            ' A validation stop reported "0" or "1" in StrRet(0) reaches the caller only as "0",
            ' because element 0 reflects the rollback.
            StrRetSer(1) = StrRet(1)
            Return StrRetSer
        Catch
            Throw
        Finally
            If tranmode = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Bal Proc"
#Region "Prev Literal in DB"

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim colName As New Collection
            Dim ColValues As New Collection
            Dim DsExec As New DataSet
            Dim strresult As String
            ' This fills ds and strUnqID before the connection is opened with that key.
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

                ' The name and the value go into two parallel collections, matched by position.
                colName.Add("@P_PrdID", Nothing, Nothing, Nothing)
                ColValues.Add(strPrdId, Nothing, Nothing)

            End If
            ' FuncInitComp is called on ObjWELNONO before its FnRtnListItem call.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColValues, colName)
            strresult = objTDll.FnDSToXML(DsObj)
            Return strresult
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Handles a field change on the screen for TXTConstCode, CBOCustomerType or TXTPrdID,
    ''' validating the value and rebuilding TBLOMTASK. With no declared return type it returns an
    ''' Object holding the strLclRet field array: "-1" or "0", then the reply XML. It needs dsRtn to
    ''' have CUS_tCusMst, CUS_tShrAcctMst and TBLCONTROL rows.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim _StrRet(2) As String
            Dim dss As DataSet
            Dim strDisp As String
            Dim drChrg As DataRow
            dss = New DataSet
            ' The status defaults to success; only a failed lookup below changes it to "0".
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
            Dim constcode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            Dim strConst As String
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' A constitution lookup runs only for a non-empty code on the TXTConstCode control; an
            ' empty result counts as not found.
            If constcode <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, constcode)
                If strLclRet(1) = "" Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    dss = objTDll.FnXMLToDS(strLclRet(1))
                    ' "Individual" maps to "I" and any other type to "O", which decides in Fntask
                    ' whether the personal and dependent fields are shown.
                    If dss.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strConst = "I"
                    Else
                        strConst = "O"
                    End If
                    ' The type is kept in ConstypeHdn so that the TXTPrdID branch can rebuild the
                    ' same "I"/"O" layout later.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dss.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run before Fntask because it removes and recreates
                    ' TBLOMTASK, while Fntask only appends rows. In the other order the Fntask
                    ' rows would be wiped. If CustomerType is neither value, TBLOMTASK must
                    ' already exist for Fntask to append to.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        Me.FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        Me.FntaskMember(dsRtn, "NonMem")
                    End If
                    Me.Fntask(dsRtn, , strConst)
                Else
                    ' A failed lookup appends V002 with the field's screen caption substituted as
                    ' the parameter.
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strDisp = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strDisp)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' A customer-type change always uses the "I" layout, whatever ConstypeHdn holds.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    Me.FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    Me.FntaskMember(dsRtn, "NonMem")
                End If
                Me.Fntask(dsRtn, , "I")
            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    Dim dsPrdName As New DataSet
                    ' Product details fill WhetherRepatriate and ShrType only when the lookup
                    ' returns at least one table.
                    dsPrdName = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")))
                    If dsPrdName.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsPrdName.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsPrdName.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strConst = "I"
                        Else
                            strConst = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            Me.FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Me.FntaskMember(dsRtn, "NonMem")
                        End If
                        Me.Fntask(dsRtn, , strConst)
                    End If
                    ''''Fetch ChargeId
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        ' The charge field is cleared first so that the concatenation starts from
                        ' an empty string.
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            ' Every row but the last is followed by "|". Rows A, B, C give
                            ' "A|B|C", and a single row gives "A" with no separator.
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                drChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                drChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                drChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                drChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    ' Once the product is valid the status is "-1", whether or not charges were
                    ' found.
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strDisp = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strDisp)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' This replaces any earlier value in strLclRet(1), including the message text set on
            ' the failure paths; those messages reach the caller through strerrmsg inside this
            ' XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Appends one TBLOMTASK row for each of 17 personal and dependent controls. "U" and "H" count
    ''' as read-only. "I" shows the controls, editable or read-only; any other constitution hides
    ''' them. "AM" first appends read-only rows for TXTConstCode and TXTPrdID and then takes the
    ''' editable path. TBLOMTASK must already exist with its columns. The DataSet is changed in
    ''' place, and the function returns Nothing.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim blnIsNewRow As Boolean = False
            Dim strTbl As String
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then
                FnTaskGroup(ds:=ds, CtlID:="TXTConstCode", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="TXTPrdID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

            End If

            ' Editable layout: "I" enables and shows each control; other values disable, hide and
            ' set ROWHIDE on it.
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds:=ds, CtlID:="CBOEducation", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOOccupation", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOProffession", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOEmployedIn", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOGrade", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTEmployersName", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOHeadofthefamily", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOMaritalStatus", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOSurType", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTMemFatHusLName", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOTitle", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTInitial_CUS_tDependentDetl", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTDepndLName", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBODepndReln", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TTDDepndDOB_TEXT", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="DivGRDDetail", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="btnAddToGRDDetail", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

                Else
                    FnTaskGroup(ds:=ds, CtlID:="CBOEducation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOOccupation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOProffession", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOEmployedIn", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOGrade", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTEmployersName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOHeadofthefamily", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOMaritalStatus", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOSurType", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTMemFatHusLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOTitle", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTInitial_CUS_tDependentDetl", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTDepndLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBODepndReln", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TTDDepndDOB_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="DivGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="btnAddToGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)

                End If
            Else
                ' Read-only layout: "I" shows the controls disabled and read-only; other values
                ' hide them.
                If strCons = "I" Then
                    FnTaskGroup(ds:=ds, CtlID:="CBOEducation", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOOccupation", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOProffession", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOEmployedIn", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOGrade", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTEmployersName", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOHeadofthefamily", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOMaritalStatus", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOSurType", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTMemFatHusLName", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOTitle", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTInitial_CUS_tDependentDetl", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTDepndLName", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBODepndReln", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TTDDepndDOB_TEXT", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="DivGRDDetail", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="btnAddToGRDDetail", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

                Else
                    FnTaskGroup(ds:=ds, CtlID:="CBOEducation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOOccupation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOProffession", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOEmployedIn", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOGrade", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTEmployersName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOHeadofthefamily", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOMaritalStatus", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOSurType", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTMemFatHusLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOTitle", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTInitial_CUS_tDependentDetl", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTDepndLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBODepndReln", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TTDDepndDOB_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="DivGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="btnAddToGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)

                End If
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Resets TBLOMTASK and appends control rows for the member section. "Mem" shows the account
    ''' controls, enabled unless the mode is "U" or "H". "NonMem" hides 11 of them. Any other type
    ''' leaves only the blank first row. ds must already contain TBLOMTASK, since Remove with an
    ''' unknown table name throws.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim blnIsNewRow As Boolean = False
            Dim ColmnCollection As DataColumnCollection
            Dim DRowtask As DataRow
            Dim strmem As String
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' The blank row is added before the columns exist; those columns then read as DBNull
            ' in it. FnTaskGroup only appends new rows, so this row stays first and empty.
            DRowtask = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(DRowtask)

            ColmnCollection = ds.Tables("TBLOMTASK").Columns
            With ColmnCollection
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            strmem = ""
            If strCusType = "Mem" Then
                strmem = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strmem = "HideMemDet"
            Else
                strmem = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' For members, the six repatriation controls are shown when CUS_tShrAcctMst row 0 has
            ' WhetherRepatriate "Yes" and hidden otherwise, in both the read-only and editable
            ' cases.
            If strmem = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds:=ds, CtlID:="TXTAltID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTPrdID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="LBLAcctID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOWhetherRepatriate", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOAcctCyID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CKLChargeId", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds:=ds, CtlID:="TXTPlaceOfLanding", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLandingIndia_TEXT", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLeaving_TEXT", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTRepatriateCountry", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTConstituent", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTFTXTConstituent", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

                    Else
                        FnTaskGroup(ds:=ds, CtlID:="TXTRepatriateCountry", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLeaving_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLandingIndia_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTPlaceOfLanding", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTConstituent", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTFTXTConstituent", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    End If
                Else
                    FnTaskGroup(ds:=ds, CtlID:="TXTAltID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="TXTPrdID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="LBLAcctID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOWhetherRepatriate", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CBOAcctCyID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds:=ds, CtlID:="CKLChargeId", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds:=ds, CtlID:="TXTPlaceOfLanding", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLandingIndia_TEXT", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLeaving_TEXT", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTRepatriateCountry", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTConstituent", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTFTXTConstituent", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    Else
                        FnTaskGroup(ds:=ds, CtlID:="TXTRepatriateCountry", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLeaving_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLandingIndia_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTPlaceOfLanding", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TXTConstituent", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds:=ds, CtlID:="TTFTXTConstituent", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    End If

                End If

            ElseIf strmem = "HideMemDet" Then
                FnTaskGroup(ds:=ds, CtlID:="TXTAltID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="TXTPrdID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="LBLAcctID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="CBOWhetherRepatriate", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="TXTRepatriateCountry", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLeaving_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="TTDDtOfLandingIndia_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="TXTPlaceOfLanding", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="CBOAcctCyID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="TXTConstituent", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds:=ds, CtlID:="CKLChargeId", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Passed to every FuncGetXMLString call and copied to objBL, so it must be set before any
    ''' entry point parses a request.
    ''' </summary>
    Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal Value As String)
            _ScrXmlSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' FnReadCaption reads field captions from this for validation messages, and objBL receives a
    ''' copy in several branches.
    ''' </summary>
    Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
#Region "Getting Document No"

    ''' <summary>
    ''' Returns the next value for a sequence purpose. If the sequence has no current value, it is
    ''' initialised first and the next value is taken with the prefix and suffix. Otherwise only
    ''' strlocation is passed, so prefix and suffix have no effect. The value is read from the first
    ''' row's Value column of the returned XML, and strUnqID must name an open connection.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strcurrval As String
            Dim strnextVal As String
            With objseq
                strcurrval = .GetCurrentValue(strUnqID, Purpose, "")
                If strcurrval = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strnextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(strnextVal).Tables(0).Rows(0)("Value")
                End If
                strnextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(strnextVal).Tables(0).Rows(0)("Value")
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Writes one control row into TBLOMTASK. With IsNewDataRow True a row is always appended: for
    ''' 3 existing rows, rowCount becomes 3, 3 &lt;= 3 holds, and row index 3 is added and filled.
    ''' With False the last row is overwritten, which throws on an empty table. An omitted Char flag
    ''' equals Nothing (character 0) and is stored as "". A string such as "y" passed for a Char
    ''' gives its first character.
    ''' </summary>
    Public Function FnTaskGroup(ByRef ds As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing,
    Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing,
    Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing,
    Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim rowCount As Integer = ds.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                rowCount = rowCount + 1
                If ds.Tables("TBLOMTASK").Rows.Count <= rowCount Then
                    Dim DRow As DataRow
                    DRow = ds.Tables("TBLOMTASK").NewRow
                    ds.Tables("TBLOMTASK").Rows.Add(DRow)
                End If
            End If
            ds.Tables("TBLOMTASK").Rows(rowCount)("CTLID") = CtlID


            If Not yRnEnable = Nothing Then
                ds.Tables("TBLOMTASK").Rows(rowCount)("ENABLE") = yRnEnable
            Else
                ds.Tables("TBLOMTASK").Rows(rowCount)("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                ds.Tables("TBLOMTASK").Rows(rowCount)("VISIBLE") = yRnVisible
            Else
                ds.Tables("TBLOMTASK").Rows(rowCount)("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                ds.Tables("TBLOMTASK").Rows(rowCount)("READONLY") = yRnReadOnly
            Else
                ds.Tables("TBLOMTASK").Rows(rowCount)("READONLY") = ""
            End If

            If Not yRnRowHide = Nothing Then
                ds.Tables("TBLOMTASK").Rows(rowCount)("ROWHIDE") = yRnRowHide
            Else
                ds.Tables("TBLOMTASK").Rows(rowCount)("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                ds.Tables("TBLOMTASK").Rows(rowCount)("CLEARCTL") = yRnClearCtl
            Else
                ds.Tables("TBLOMTASK").Rows(rowCount)("CLEARCTL") = ""
            End If
            ' For a String, comparing with Nothing treats Nothing and "" alike, so both store an
            ' empty FOCUSTOCTRL.
            If Not FocusToCtlID = Nothing Then
                ds.Tables("TBLOMTASK").Rows(rowCount)("FOCUSTOCTRL") = FocusToCtlID
            Else
                ds.Tables("TBLOMTASK").Rows(rowCount)("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next value for a purpose and branch, then hands it back through SetNextValue. When
    ''' the returned Changed is not "0", the value from SetNextValue replaces it. With no tables or
    ''' no rows, the function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsCountTbl As New DataSet
            Dim strCount As String
            Dim dsCount As New DataSet
            With objseq
                dsCountTbl = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))

                If dsCountTbl.Tables.Count > 0 Then
                    If dsCountTbl.Tables(0).Rows.Count > 0 Then
                        strCount = dsCountTbl.Tables(0).Rows(0)("Value")
                        dsCount = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strCount, strPurpose, "", strBrID))
                        If dsCount.Tables(0).Rows(0)("Changed") <> "0" Then
                            strCount = dsCount.Tables(0).Rows(0)("Value")
                        End If
                        Return strCount
                    End If
                End If

            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value only, without calling SetNextValue. The XML must contain at least one
    ''' table; with zero rows the function yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsCountTbl As New DataSet
            Dim strCount As String
            Dim dsCount As New DataSet
            With objseq
                dsCountTbl = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsCountTbl.Tables(0).Rows.Count > 0 Then
                    strCount = dsCountTbl.Tables(0).Rows(0)("Value")
                    Return strCount
                End If

            End With
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Stamps audit and approval columns on every ITEMDET row of the address XML and returns it in
    ''' attribute format. For "NC"/"GC", a FnChkApprv result of "0" marks the rows approved by
    ''' "Auto"; otherwise they are marked pending with SENDTOEDIT "Y". "MC" sets modifier fields.
    ''' "A" always marks them approved. Created-by and created-date are always set.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String,
                                            ByVal SubID As String, ByVal strAddsXml As String,
                                            ByVal AccessdDt As String, ByVal AccessdBy As String,
                                            ByVal Oprtn As String) As String
        Try
            Dim DSet As New DataSet
            Dim Tbl As New DataTable
            Dim strAuth(2) As String
            Dim strAppFlg As String
            Dim strNewDS As String

            DSet = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAuth(0) = "0" Then 'Fully Auth
                    Me.FnAssignToDS(DSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Me.FnAssignToDS(DSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Me.FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                    Me.FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                    Me.FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Because FnAssignToDS skips empty values, these "" entries only add the
                    ' columns if missing and leave existing values as they were.
                    Me.FnAssignToDS(DSet, "LSTAPPRVDBY", "", "ITEMDET")
                    Me.FnAssignToDS(DSet, "LSTAPPRVDDT", "", "ITEMDET")
                    Me.FnAssignToDS(DSet, "APPROVE", "N", "ITEMDET")
                    Me.FnAssignToDS(DSet, "REJECT", "", "ITEMDET")
                    Me.FnAssignToDS(DSet, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Me.FnAssignToDS(DSet, "PURPOSE", Purp, "ITEMDET")
                Me.FnAssignToDS(DSet, "ID", KeyFldID, "ITEMDET")
                Me.FnAssignToDS(DSet, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                Me.FnAssignToDS(DSet, "LSTMODBY", AccessdBy, "ITEMDET")
                Me.FnAssignToDS(DSet, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strAuth = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAuth(0) = "0" Then 'Fully Auth
                    Me.FnAssignToDS(DSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Me.FnAssignToDS(DSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Me.FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                    Me.FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                    Me.FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Me.FnAssignToDS(DSet, "APPROVE", "Y", "ITEMDET")
                    Me.FnAssignToDS(DSet, "REJECT", "N", "ITEMDET")
                    Me.FnAssignToDS(DSet, "SENDTOEDIT", "N", "ITEMDET")
                End If
                Me.FnAssignToDS(DSet, "PURPOSE", Purp, "ITEMDET")
                Me.FnAssignToDS(DSet, "ID", KeyFldID, "ITEMDET")
                Me.FnAssignToDS(DSet, "SUBID", SubID, "ITEMDET")
            End If
            Me.FnAssignToDS(DSet, "CRTDBY", AccessdBy, "ITEMDET")
            Me.FnAssignToDS(DSet, "CRTDDT", AccessdDt, "ITEMDET")

            strNewDS = objTDll.FnXMLInAttrFrmt(DSet)
            Return strNewDS
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the named column exists, then writes the value into every row of the table. An
    ''' empty value adds the column but writes nothing. TblNumber goes to Tables() as a string, so
    ''' it is matched as a table name; callers in this class pass "ITEMDET".
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim IntCnt As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For IntCnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(IntCnt)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                For IntCnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(IntCnt)(ItmName) = ItmVal.ToString
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column unconditionally and sets only row 0. The table needs at least one row, and a
    ''' column of that name must not already exist, since Columns.Add throws on a duplicate name.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same outcome as FnAssignToDS: missing column added, value written to every row unless empty.
    ''' Here the column is found by comparing each column name in a loop rather than by
    ''' Columns.Contains.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim Bln As Boolean = False
        Try


            Dim IntCnt As Integer
            For IntCnt = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(IntCnt).ColumnName = strItmName Then

                    Bln = True
                    Exit For
                End If
            Next

            If Bln = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For IntCnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(IntCnt)(strItmName) = strItmVal.ToString
                End If
            Next

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

#End Region

End Class
End Namespace
