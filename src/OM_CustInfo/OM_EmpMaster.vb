' Serves an employee master screen whose data also reaches customer master tables. The main entry
' points take the screen's request XML, unpack event values and table data into shared fields,
' call data-access helpers over a connection keyed by a per-request id, and return the screen XML
' with appended messages. FnAssgnEvToStr runs first in each of them because it sets the connection
' string, the operation tag and the strUnqID key that every connection, transaction, commit,
' rollback and close call uses. FnSetToDB picks an insert, modify, draft, approve or reject on the
' operation tag and commits only while StrCommitFld is still "-1". FnFetchFrmDB loads a record or
' assigns a new employee number, FnDeleteFrmDB removes one, and FnCallFrmUIEvent with Fntask,
' FntaskMember and FnTaskGroup answers control events by filling a TBLOMTASK table of per-control
' display flags. Results and flags live in class fields, so an instance carries state from one
' call into the next.
Option Strict Off
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.DateAndTime
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess.FRW
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGen
Imports WELNONO.BL_CustInfo
Imports WELNONO.OM_CustInfo

Imports OM_Reports.FRW
Imports OM_Reports.DAL_Reports
Imports OM_Reports.BL_Reports

Namespace OM_CustInfo
Public Class OM_EmpMaster
#Region "Object Declaration"

    ''' <summary>
    ''' objUnAuth and objuna below are two separate instances of the same unauthorised-record
    ''' helper; FnFetchFrmDB uses this one for FnGETUnAuth, and every other method uses objuna.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Source of the connection string; FnAssgnEvToStr reads it through GetCnStr on every request.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config.CBS_Config
    ''' <summary>
    ''' Only its ScrXmlSchema and ScrXmlCaption properties are set here, in the M/V and N fetch
    ''' paths.
    ''' </summary>
    Dim objBL As New BL_CustInfo.clsBL_CustomerMaster
    Dim objdraft As New TTDraft.DAL_Draft
    ''' <summary>
    ''' Data-access object for the master tables; the approval path copies _ScrXmlSchema onto it
    ''' before calling FuncCUS_sUPDCusMst.
    ''' </summary>
    Dim objdal As New DAL_CustInfo.clsDAL_CustomerMaster
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Converts between DataSet and XML (FnDSToXML, FnXMLToDS, and the element and attribute
    ''' formats) and reads message text for an id and language through FNReadResource.
    ''' </summary>
    Dim objTDll As New TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGen.clsWELNONOGEN
    ''' <summary>
    ''' Parses request XML with FuncGetXMLString, builds response XML with FuncSetXMLString, and
    ''' returns strerrmsg extended by one message from FuncAppendMessage.
    ''' </summary>
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager; every call is keyed by strUnqID, so FnAssgnEvToStr must
    ''' have set that key before FuncCreateConnection, and each entry point closes the connection in
    ''' its Finally block.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; its answers come back
    ''' as XML whose first row holds a Value column.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Address data access; the approval path sends all address rows to it in a single FuncSetToDB
    ''' call.
    ''' </summary>
    Dim objadd As New DAL_Address
    Dim dset As New DataSet
    ''' <summary>
    ''' Event-variable collections shared by every method: passed to FuncGetXMLString at each parse
    ''' and read by FnRtnEntColValue; FnFetchFrmDB also changes evTaskName in it before building its
    ''' response.
    ''' </summary>
    Dim ColnEntVar() As Collection
#End Region

#Region "Function Initpage"

    ''' <summary>
    ''' Parses the request, opens and at once closes a connection on the request key, and returns
    ''' status "-1" with the parsed dsRtn echoed back as response XML. Only the first two slots of
    ''' the three-slot array are filled.
    ''' </summary>
    Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsInit As New DataSet
            Dim StrInitRet(2) As String
            ' dsInit only receives the parse done inside FnAssgnEvToStr; the response is built
            ' from dsRtn, which is parsed just after.
            dsInit.DataSetName = "DETAIL"

            Call FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)

            StrInitRet(0) = "-1"
            StrInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrInitRet
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

#End Region

#Region "declaration"
    ''' <summary>
    ''' Menu id; FnSetToDB overwrites it with the request's evScrId value and, when it is non-empty,
    ''' uses it for the unauthorised-record check and insert.
    ''' </summary>
    Private _ParentMnuId As String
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
    ''' <summary>
    ''' Schema handed to every FuncGetXMLString call and copied onto objdal and objBL before their
    ''' calls.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Public Property ParentXML As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    Private strScrChangXML As String
    ''' <summary>
    ''' Caption XML from which FnReadCaption takes field captions that fill message parameters, such
    ''' as the ConstCode, PrdID and CusID captions.
    ''' </summary>
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    ''' <summary>
    ''' SelectedItems holds the approval path's ChargeID value; strerrmsg1 is scratch text for one
    ''' resource message before it gets its parameters.
    ''' </summary>
    Private strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove As String
    Private strPKID As String
    Private StrBrId As String
    Private strchecksum As String
    ''' <summary>
    ''' Running outcome flag for the current write: set to "-1" at the start of FnSetToDB and
    ''' FnDeleteFrmDB and turned to "0" by any step that does not return "-1"; only "-1" leads to
    ''' commit.
    ''' </summary>
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    ''' <summary>
    ''' Accumulated message XML for the current request; it is passed into FuncGetXMLString at each
    ''' parse, extended by FuncAppendMessage and embedded in the response by FuncSetXMLString.
    ''' </summary>
    Private strerrmsg, strlang As String
    Private strTblName As String
    ''' <summary>
    ''' Operation tag from evOprtnTag; FnSetToDB branches on NC/GC, MC, NF, GF, A and R, and
    ''' FnFetchFrmDB on U, M/V and N.
    ''' </summary>
    Private strOPRTN As String
    ''' <summary>
    ''' Per-request key built in FnAssgnEvToStr; it names the connection and transaction inside
    ''' objtxn and is passed to every data-access call.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Record key sent with unauthorised-record and draft calls, built from values joined by "|"
    ''' such as BranchId|EmpNo; each method rebuilds it from its own tables.
    ''' </summary>
    Private strScrMnVal As String
    Private strMsgID As String
    Private StrFldNm, StrtblNm As String
    Private mode As String
    Private strconn As String
    Private strPrdId As String
    ''' <summary>
    ''' Display value sent with draft rows; only FnDeleteFrmDB assigns it (from MemLName), so the
    ''' draft calls in FnSetToDB send whatever it last held on this instance.
    ''' </summary>
    Private StrDispFld As String
    Private strCusId As String
    Private StrMsgParam As String
    Private strscreenxml As String
    Private StrOprBrId As String
    ''' <summary>
    ''' Set to "Y" right after a transaction begins in NF, GF, A and R and to "N" once it is
    ''' committed or rolled back; FnSetToDB's Finally block rolls back while it is still "Y", which
    ''' is the case when an exception escapes in between.
    ''' </summary>
    Private strtxnflag As String
    Private strScrID As String
    Private tranmode1, tranmode2 As Boolean
#End Region

    Public Property ScrXmlSchema As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the request XML into the shared ColnEntVar and the given DataSet, then copies the
    ''' event values every later step needs into fields and builds strUnqID. It returns Nothing; its
    ''' results are the fields it sets.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEv As DataSet) As Object
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEv, strerrmsg, _ScrXmlSchema)
            ' Connection string for the objtxn calls that follow in each entry point.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The key joins user id, menu id and date-time and then drops every space: user "u1",
            ' menu "m2" and date-time "t 3" give "u1m2t3". Two requests with the same three values
            ' share one connection key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the next value of the sequence for Purpose under key strUnqID. When GetCurrentValue
    ''' yields "" the sequence is initialised first and the next value is drawn with strPrefx and
    ''' strSuffx; otherwise it is drawn with strlocation and no prefix or suffix is passed. Either
    ''' way the result is the Value column of the first row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strcurval, strnewid As String
            With objseq
                strcurval = .GetCurrentValue(strUnqID, Purpose)
                If strcurval = "" Then
                    ' The initialisation parameters are fixed; only the key and Purpose vary per
                    ' call.
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strnewid = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return objTDll.FnXMLToDS(strnewid).Tables(0).Rows(0)("Value")
                Else
                    strnewid = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strnewid).Tables(0).Rows(0)("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function

#Region "Function FnDelFrmDb & FnFetchFrmDb"
    ''' <summary>
    ''' Shared DataSets for all entry points: dsRtn is the parsed screen data echoed back in most
    ''' responses, and ds is the one filled inside FnAssgnEvToStr.
    ''' </summary>
    Private dsRtn As New DataSet, dsBy As New DataSet, ds As New DataSet, DsSel As New DataSet, dss As New DataSet
    Private dsdraft As New DataSet, dsChrgTmp As New DataSet, dsnew As New DataSet, DsObj As New DataSet
    Private dsAddRef As New DataSet, dsAdd As New DataSet, dsDesc As New DataSet, dssnew As New DataSet
    Private dssupd As New DataSet, dsreturn As New DataSet
    Private DRW As DataRow, dradd As DataRow
    ''' <summary>
    ''' Result arrays follow one convention in this class: slot 0 is a status, "-1" for success and
    ''' "0" for failure with other codes passed through, and slot 1 is response or message XML.
    ''' </summary>
    Private StrRet(2) As String, StrUnRet(2) As String, StrAddRet(2) As String, StrRetLcl(2) As String
    Private strChargeID(2) As String, Ret(2) As String, RetDesc(2) As String, strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems() As String
    Private inti As Integer, IntVald As Integer


    ''' <summary>
    ''' Applies the write chosen by the operation tag and returns the status array. NC/GC insert and
    ''' MC update the master after recording an unauthorised entry, NF and GF save or update a
    ''' draft, A approves the pending record and R rejects it; each begins a serializable
    ''' transaction on strUnqID and commits only while StrCommitFld is still "-1". NC/GC and MC
    ''' return from inside their branch, the others fall through to the shared response at the end,
    ''' and Finally closes the connection on every path.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim dsGeneralDet As DataSet
            Dim dsMemTypesDet As DataSet
            Dim dsAddCopy As DataSet
            Dim dsConstCheck As DataSet
            Dim intCol, intCP, intCP1, intCP2 As Integer
            Dim strArryCP As String
            Dim strAutoNumCP As String
            Dim strCtrlName As String
            Dim strConstype As String
            Dim strCustCode As String
            Dim strAcctNo As String
            Dim strBusnsDt As String
            Dim strPrevShareCategory As String
            Dim strCrtdPlay As String
            Dim StrtblCus As String
            Dim strDraftXML As String
            Dim StrProcMsg As String
            Dim objDetailXml As Object
            Dim objDescXml As Object
            Dim strGuarParamChk, strPowEmpParamChk As String
            Dim StrShraccNo As String
            Dim ArrReject() As String

            dsGeneralDet = New DataSet
            dsMemTypesDet = New DataSet
            dsAddCopy = New DataSet
            dsConstCheck = New DataSet
            ' strPrevShareCategory stays "0" and becomes the fourth component of the customer id
            ' built in the approval path.
            strPrevShareCategory = "0"
            StrCommitFld = "-1"
            ' ds comes from the parse inside FnAssgnEvToStr and dsRtn from the second parse below;
            ' the unauthorised-record XML and the GF draft use ds, while the master writes use
            ' dsRtn.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These reads need SAM_tEmpMaster, TBLCONTROLDEF and TBLCONTROL each with a row 0 for
            ' every operation tag, including A and R; a missing table or row raises an exception
            ' before any branch runs.
            StrBrId = dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("BranchId")
            strCustCode = dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Three keys are built in turn: BranchId|EmpNo here, EmpNo|EmpName a few reads later,
            ' and BranchId|EmpNo again inside NC/GC. The unauthorised-record calls in NC/GC and MC
            ' therefore use EmpNo|EmpName; EmpNo "E5" and EmpName "K" give "E5|K".
            strScrMnVal = (dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("BranchId")) + "|" + dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpNo")
            ' Name of dsRtn's first table, used as the caption lookup table for the P010 message
            ' in the approval path.
            strTblName = dsRtn.Tables(0).TableName
            strAutoNumCP = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strAcctNo = dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpNo")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strScrMnVal = (dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpNo")) + "|" + dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpName")
            strCrtdPlay = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The operating branch is forced to "1" on every call, replacing the evBrId value
            ' FnAssgnEvToStr stored.
            StrOprBrId = "1"
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strXml = objTDll.FnDSToXML(ds)
                ' Both the unauthorised insert and the master insert below run after this begin on
                ' the same key, and one commit or rollback ends them.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tran_atomicandserializable)
                ' The unauthorised record is written only when a menu id is present and
                ' FnFetchFrmUnAuth returns "0"; any other fetch result skips the insert without
                ' marking failure.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strAcctNo, strCrtdPlay, strBusnsDt, strXml)
                        If Ret(0) <> "-1" Then StrCommitFld = "0"
                    End If
                End If
                strScrMnVal = (dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("BranchId")) + "|" + dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpNo")
                StrtblCus = objTDll.FnDSToXML(dsRtn)
                ' Inserts the employee master from dsRtn's XML; "-1" from it is the success signal
                ' checked next.
                strLclRet = objdal.FuncCus_sInsCusMst_EMP(strUnqID, StrtblCus)

                ' Commit needs the master insert to return "-1" and no earlier step to have
                ' cleared StrCommitFld. Message P020 with resource text P006 is appended on either
                ' outcome; only the status and the commit or rollback differ.
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' The response carries dsRtn and the messages; this return skips the shared tail,
                ' but Finally still closes the connection.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                ' Same unauthorised-record handling as NC/GC, except the key stays EmpNo|EmpName
                ' because it is not reset before the update.
                strXml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tran_atomicandserializable)
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strAcctNo, strCrtdPlay, strBusnsDt, strXml)
                        If Ret(0) <> "-1" Then StrCommitFld = "0"
                    End If
                End If
                StrtblCus = objTDll.FnDSToXML(dsRtn)
                ' Updates the employee master identified by EmpNo (held in strCustCode) from
                ' dsRtn's XML; success appends P001, failure P020 with P006 text.
                strLclRet = objdal.FuncCus_sUpdateEmpMst(strUnqID, StrtblCus, strCustCode)
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "NF" Then 'New Save Function starts here
                ' Draft save: strtxnflag "Y" from here until commit or rollback lets Finally undo
                ' the transaction if an exception escapes.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tran_atomicandserializable)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(dsRtn)
                ' The draft stores the whole dsRtn as XML under the menu id and record key,
                ' stamped with the creating user and date-time.
                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrRet(0) = "0"
                End If
                ' Commit or roll back, then clear strtxnflag; the response is built by the shared
                ' tail after the branch chain.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If

            ElseIf strOPRTN = "GF" Then 'Draft Updation thru GF
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tran_atomicandserializable)
                strtxnflag = "Y"
                ' GF updates the draft row whose primary key is HDU_PK_ID, storing ds rather than
                ' dsRtn.
                strscreenxml = objTDll.FnDSToXML(ds)
                strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrCommitFld = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"))
                    StrRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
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
                ' Approval path. FnDelAuthRec and FnAppEmpMst run before the transaction is begun
                ' on this key, and message P003 is appended whatever they return.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                Call objdal.FnDelAuthRec(strUnqID, strPKID)
                'Drafting Part
                strDraftXML = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnAppEmpMst(strUnqID, StrBrId, strCustCode)
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"))
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tran_atomicandserializable)
                strtxnflag = "Y"
                ' FnApprove's slot 0 selects the outcome: "1" approves and rebuilds the record,
                ' "2" commits with P014, "3" rolls back with P007, "4" runs the child-approval
                ' check, "5" rolls back with P008.
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                If strAppRet(0) = "1" Then
                    Dim dstemp As New DataSet
                    ' dssupd row 0 holds the saved screen XML in column 0 and values to stamp in
                    ' the remaining columns; the screen XML becomes dsnew, and each column from
                    ' index 1 on is stamped onto CUS_tCusMst. With three columns, indexes 1 and 2
                    ' are stamped.
                    dssupd = objTDll.FnXMLToDS(strAppRet(1))
                    dstemp = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0))
                    dsnew = dstemp.Copy
                    For intCol = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(intCol).ToString, dssupd.Tables(0).Rows(0).Item(intCol), "CUS_tCusMst")
                    Next
                    ' Grid rows in Detail_GrdXml sit as XML in one cell; they are parsed,
                    ' converted through element format and back to a DataSet, renamed ITEMDET so
                    ' FnAssignToDSApp can target them by name, stamped with the same columns and
                    ' written back in attribute format. An empty cell or an empty grid is left as
                    ' it was.
                    objDetailXml = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                    If objDetailXml <> "" Then
                        dsGeneralDet = objTDll.FnXMLToDS(objDetailXml)
                        If dsGeneralDet.Tables.Count > 0 Then
                            If dsGeneralDet.Tables(0).Rows.Count > 0 Then
                                objDetailXml = objTDll.FnXMLInEltFrmt(dsGeneralDet)
                                dsGeneralDet = objTDll.FnXMLToDS(objDetailXml)
                                dsGeneralDet.Tables(0).TableName = "ITEMDET"
                                For intCol = 1 To dssupd.Tables(0).Columns.Count - 1
                                    FnAssignToDSApp(dsGeneralDet, dssupd.Tables(0).Columns(intCol).ToString, dssupd.Tables(0).Rows(0).Item(intCol), "ITEMDET")
                                Next

                                dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsGeneralDet)
                            End If
                        End If
                    End If

                    ' Same round trip for the Description_GrdXml grid, without the table and
                    ' row-count checks used above.
                    objDescXml = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                    If objDescXml <> "" Then
                        dsMemTypesDet = objTDll.FnXMLToDS(objDescXml)
                        objDescXml = objTDll.FnXMLInEltFrmt(dsMemTypesDet)
                        dsMemTypesDet = objTDll.FnXMLToDS(objDescXml)
                        dsMemTypesDet.Tables(0).TableName = "ITEMDET"
                        For intCol = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsMemTypesDet, dssupd.Tables(0).Columns(intCol).ToString, dssupd.Tables(0).Rows(0).Item(intCol), "ITEMDET")
                        Next

                        dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsMemTypesDet)
                    End If

                    objdal.ScrXmlSchema = _ScrXmlSchema
                    ' strGuarParamChk is "N" and strPowEmpParamChk "Y" here; the reject path
                    ' passes "R" and "N" in those argument positions.
                    strGuarParamChk = "N"
                    strPowEmpParamChk = "Y"
                    ' strCustCode is now re-read as CusId from dsRtn's first table, replacing the
                    ' EmpNo value it held.
                    strCustCode = dsRtn.Tables(0).Rows(0).Item("CusId")
                    strAutoNumCP = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                    ' ConstType of the constitution code picks the third id component: Individual
                    ' gives "I", Institution "N", anything else "T". The lookup must return a row,
                    ' or the read throws.
                    dsConstCheck = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")))
                    strConstype = dsConstCheck.Tables(0).Rows(0).Item("ConstType")
                    If strConstype = "Individual" Then
                        strCtrlName = "I"
                    ElseIf strConstype = "Institution" Then
                        strCtrlName = "N"
                    Else
                        strCtrlName = "T"

                    End If
                    ' Branch id is left-padded with zeros to three characters: "7" becomes "007"
                    ' and "12" becomes "012", three or more characters stay unchanged, and ""
                    ' becomes "00".
                    If Len(StrBrId) <= 1 Then
                        StrBrId = "00" + StrBrId
                    ElseIf (Len(StrBrId) >= 2 And Len(StrBrId) < 3) Then
                        StrBrId = "0" + StrBrId
                    End If

                    StrShraccNo = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")

                    ' Share type gives the first component: ASREP or ASINST in any letter case
                    ' give "A", exactly "BS" gives "B", and everything else gives "N".
                    If UCase(StrShraccNo) = "ASREP" Or UCase(StrShraccNo) = "ASINST" Then
                        StrShraccNo = "A"
                    ElseIf StrShraccNo = "BS" Then
                        StrShraccNo = "B"
                    Else
                        StrShraccNo = "N"
                    End If
                    ' Components are joined without separators: ShrType "asrep", branch "7",
                    ' ConstType "Individual" and AutoNum "45" give "A" & "007" & "I" & "0" & "45"
                    ' = "A007I045". When the trimmed CusId differs, the new id goes to
                    ' TBLCONTROL.NewCusID and P010 is appended with the CusID caption and the new
                    ' id.
                    StrProcMsg = StrShraccNo & StrBrId & strCtrlName & strPrevShareCategory & strAutoNumCP
                    If strCustCode.Trim <> StrProcMsg.Trim Then
                        dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = StrProcMsg.Trim
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & StrProcMsg)

                    End If
                    ' A non-empty ChargeID selection gets the approval date-time and user stamped
                    ' onto every CUS_tAcctCharges row.
                    SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                    If SelectedItems <> "" Then
                        FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                        FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                    End If
                    ' Writes the rebuilt dsnew, with messages, back to the master; AllowOverride,
                    ' the operation tag and _ScrXmlCaption are passed through.
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strGuarParamChk, strPowEmpParamChk, strOPRTN, _ScrXmlCaption)
                    '*************Check Child Approval********************

                    Call FnChkChildApproval(strUnqID, ds, strLclRet)
                    '*************Check Child Approval********************
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' Any failure here, including one reported by FnChkChildApproval, rolls back
                    ' at once and returns strLclRet with its message XML turned into a response
                    ' over dsRtn; the shared tail is not reached.
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        Return strLclRet
                    End If
                    If strLclRet(0) = "-1" Then
                        ' The pending unauthorised record is removed only after the master update
                        ' succeeded.
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If

                    If strLclRet(0) = "-1" Then
                        ' Address step: column 0 of TBLCONTROL, read by position, holds address
                        ' XML. Each address row is copied into a one-row ITEMDET table and turned
                        ' into XML by FnAssignAddsToDS with purpose "CUS", the customer code and
                        ' sub id "1", and the pieces are joined.
                        dsAddCopy = dsnew.Copy
                        strArryCP = dsAddCopy.Tables("TBLCONTROL").Rows(0).Item(0)
                        If strArryCP <> "" Then
                            dsAddRef = objTDll.FnXMLToDS(strArryCP)
                            strArryCP = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strArryCP)
                            dsAdd = New DataSet
                            dsAdd.Tables.Add("ITEMDET")
                            dradd = dsAdd.Tables("ITEMDET").NewRow
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""
                            ' dsAdd is reused for every address row: its columns are created on
                            ' the first pass only, and the dssupd values are stamped only then, so
                            ' later rows keep those stamped values in every column their own copy
                            ' does not overwrite.
                            For intCP = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For intCP1 = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If intCP = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intCP1).ColumnName)
                                    End If
                                    dsAdd.Tables("ITEMDET").Rows(0)(intCP1) = dsAddRef.Tables(0).Rows(intCP)(intCP1)
                                Next
                                If intCP = 0 Then
                                    For intCP2 = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(intCP2).ToString, dssupd.Tables(0).Rows(0).Item(intCP2), "ITEMDET")
                                    Next
                                End If
                                strArryCP = objTDll.FnXMLInAttrFrmt(dsAdd)
                                stradd = stradd + FnAssignAddsToDS("CUS", strCustCode, "1", strArryCP, strCrtdDtTime, strCrtdBy, strOPRTN)
                            Next
                            ' Each fragment carries its own NewDataSet root; stripping them all
                            ' and wrapping once gives a single root, so two addresses end up side
                            ' by side under one NewDataSet.
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" + stradd + "</NewDataSet>"
                            ' All addresses are saved in one call; anything but "-1" marks the
                            ' approval failed.
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                            If StrAddRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                    End If
                    ' strMsgID picks the closing message for the shared tail: P003 on success,
                    ' E001 otherwise.
                    If StrCommitFld = "-1" Then
                        strMsgID = "P003"

                    Else
                        strMsgID = "E001"
                    End If
                ElseIf strAppRet(0) = "2" Then
                    ' Code "2" leaves StrCommitFld alone, so the transaction commits with message
                    ' P014.
                    strMsgID = "P014"
                ElseIf strAppRet(0) = "3" Then
                    ' Code "3" clears StrCommitFld, so the transaction rolls back with message
                    ' P007.
                    strMsgID = "P007"
                    StrCommitFld = "0"

                ElseIf strAppRet(0) = "4" Then

                    ' Code "4" runs FnCheckChildApprvl over dsRtn and then FnChkChildApproval,
                    ' which can turn a success into "0" with child messages.
                    strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)

                    Call FnChkChildApproval(strUnqID, ds, strLclRet)

                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' On failure this rolls back here without returning, so the shared tail also
                    ' takes its rollback path with StrCommitFld "0".
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                        StrCommitFld = "0"
                    End If
                    ' On success the unauthorised record is removed and V040 is chosen as the
                    ' closing message.
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        strMsgID = "V040"
                    End If

                ElseIf strAppRet(0) = "5" Then
                    ' Code "5" clears StrCommitFld, so the transaction rolls back with message
                    ' P008.
                    strMsgID = "P008"
                    StrCommitFld = "0"
                End If


                ' strMsgID is a class field; when it is "" or Nothing, which VB treats as equal in
                ' this comparison, no closing message is appended.
                If strMsgID = "" Then
                    strerrmsg = strerrmsg
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"))
                End If
                ' Shared decision for A: commit with status "-1" while StrCommitFld is "-1",
                ' otherwise roll back with status "0".
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                    StrRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                    StrRet(0) = "0"
                End If
            ElseIf strOPRTN = "R" Then
                ' Reject path: FnReject must return "-1" before the master is updated.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tran_atomicandserializable)
                strtxnflag = "Y"
                ArrReject = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                If ArrReject(0) = "-1" Then
                    Dim Rejstate As String
                    Dim pk_val As String
                    Rejstate = "R"
                    pk_val = "N"
                    ' Rejstate "R" and pk_val "N" take the argument positions that carry
                    ' strGuarParamChk and strPowEmpParamChk in the approval call; no caption
                    ' argument is passed.
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, Rejstate, pk_val, strOPRTN)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                        StrRet(0) = "0"
                    End If
                Else
                    StrCommitFld = "0"
                    ' A failed reject returns FnReject's own status code in slot 0, with E001
                    ' appended.
                    StrRet(0) = ArrReject(0)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                End If

                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If

            End If

            ' Shared response for NF, GF, A, R and any tag no branch matched: dsRtn plus the
            ' accumulated messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Rolls back only while strtxnflag marks a transaction as open, then closes the
            ' connection for this key on every path.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Runs FnCusChkBOChildApproval for the branch, product and account in ds and reports through
    ''' the ByRef strLclRet; the return value is Nothing. When the check returns "0", each row it
    ''' lists becomes an ERROR message built from the row's ERRORNO resource text and VALUE
    ''' parameter, slot 0 becomes "0" and slot 1 the accumulated messages; any other result leaves
    ''' strLclRet as passed.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim strArryCP() As String
            Dim strCldApprvlDS As DataSet
            Dim CldApprvlRows As Integer
            Dim intRow As Integer
            Dim StrShraccNo As String
            Dim strBusnsDt As String
            Dim StrMsgPrm As String
            ReDim strArryCP(2)
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Overwrites the class fields StrBrId and strPrdId; ds must contain CUS_tCusMst and
            ' CUS_tShrAcctMst, each with a row 0.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            StrShraccNo = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            strArryCP = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrShraccNo, strBusnsDt)
            ' A failure already in strLclRet seeds strerrmsg with its message XML, so the child
            ' messages are appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            strCldApprvlDS = New DataSet
            If strArryCP(0) = "0" Then
                strCldApprvlDS = objTDll.FnXMLToDS(strArryCP(1))
                CldApprvlRows = strCldApprvlDS.Tables(0).Rows.Count - 1
                For intRow = 0 To CldApprvlRows
                    ' Each row sets slot 0 and slot 1 again; after the loop slot 1 holds the
                    ' messages of all rows. A "0" result with no rows leaves strLclRet untouched.
                    strLclRet(0) = strArryCP(0)
                    strerrmsg1 = objTDll.FNReadResource(strCldApprvlDS.Tables(0).Rows(intRow).Item("ERRORNO"), strlang, "MSG")
                    StrMsgPrm = clsXMLMessage.FnAssgnMsgParam(strCldApprvlDS.Tables(0).Rows(intRow).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strCldApprvlDS.Tables(0).Rows(intRow).Item("ERRORNO"), "ERROR", StrMsgPrm)
                    strLclRet(1) = strerrmsg
                Next

            End If
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the screen for a fetch. Tag U reloads a pending unauthorised copy by its primary key,
    ''' M and V rebuild the employee from the four objdal fetches below, and N assigns a new
    ''' employee number; U (when its fetch succeeds) and M/V return their own response over ds,
    ''' while N and other tags return dsRtn with status "-1". The connection opened on strUnqID is
    ''' closed in Finally, and no transaction is begun.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strAddrRet() As String
        Dim strTypeCode As String
        Try
            Dim ArrUnAuth(0) As String
            Dim dsUnAuth As New DataSet
            Dim intPkId As Integer

            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("BranchId")
            strCusId = dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Here the key is BranchId alone.
            strScrMnVal = dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("BranchId")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "U" Then
                ' The primary key must convert to Integer; CInt throws otherwise.
                intPkId = CInt(ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                ArrUnAuth = objUnAuth.FnGETUnAuth(strUnqID, intPkId)
                If ArrUnAuth(0) = "-1" Then
                    ' Slot 1 wraps the saved screen XML in the first cell of its first table; that
                    ' XML replaces ds entirely, and the requested primary key is written back into
                    ' it.
                    dsUnAuth = objTDll.FnXMLToDS(ArrUnAuth(1))
                    ds = New DataSet
                    ds = objTDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0).Item(0))
                    ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = intPkId
                    With ds.Tables("SAM_tEmpMaster").Rows(0)
                        .Item("BranchID") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("BranchID")
                        .Item("EmpName") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpName")
                        .Item("EmpSex") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpSex")
                        .Item("EmpCast") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpCast")
                        .Item("NameCaste") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("NameCaste")
                        .Item("EmpDesig") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpDesig")
                        .Item("EmpRelign") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpRelign")
                        .Item("Nation") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("Nation")
                        .Item("EmpBld") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpBld")
                        .Item("EmpDOB") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpDOB")
                        .Item("WheRep") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("WheRep")
                        .Item("DomisalPla") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("DomisalPla")
                        .Item("RepDT") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("RepDT")
                        .Item("WheMarr") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("WheMarr")
                        .Item("DTMarr") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("DTMarr")
                        .Item("EmpDOJ") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("EmpDOJ")
                        .Item("BnkRelNme") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("BnkRelNme")
                        .Item("BnkGen") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("BnkGen")
                        .Item("DTPromtion") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("DTPromtion")
                        .Item("BnkSplCat") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("BnkSplCat")
                        .Item("RelaBank") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("RelaBank")
                        .Item("PFNo") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("PFNo")
                        .Item("PANNo") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("PANNo")
                        .Item("SBNO") = ds.Tables("SAM_tEmpMaster").Rows(0).Item("SBNO")
                    End With
                    With ds.Tables("TBLCONTROLDEF").Rows(0)
                        .Item("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    End With
                    ' The status comes from the class field strLclRet: "0" adds V017 and returns
                    ' "1", anything else returns "-1"; both responses are built over ds.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    End If
                End If
            End If

            ' M and V need a non-empty EmpNo; an empty one returns an inline P020 message without
            ' any fetch.
            If strOPRTN = "M" Or strOPRTN = "V" Then
                If strCusId.Length <= 0 Then
                    Dim strXmlstr As String
                    strXmlstr = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>" & "Invalid Employee No" & "</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strXmlstr)
                    Return StrRet
                End If
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Each fetch below signals success with "-1" and returns XML whose first table
                ' holds the rows; a failed fetch leaves its part of ds unchanged.
                strLclRet = objdal.FNFtchEmpPersonal(strUnqID, strCusId)
                If strLclRet(0) = "-1" Then
                    Dim ds_FetchPersonal As New DataSet, dsReturn As New DataSet, dsTempEmpPersonal As New DataSet
                    dsTempEmpPersonal = objTDll.FnXMLToDS(strLclRet(1))
                    ' Copies the fetched personal columns into ds rather than dsRtn, since ds is
                    ' the DataSet returned for M and V, and sets FamAnnuInc to zero.
                    With ds.Tables("SAM_tEmpMaster").Rows(0)
                        .Item("BranchID") = dsTempEmpPersonal.Tables(0).Rows(0).Item("BranchID")
                        .Item("EmpName") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpName")
                        .Item("EmpSex") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpSex")
                        .Item("EmpCast") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpCast")
                        .Item("NameCaste") = dsTempEmpPersonal.Tables(0).Rows(0).Item("NameCaste")
                        .Item("EmpDesig") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpDesig")
                        .Item("EmpRelign") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpRelign")
                        .Item("Nation") = dsTempEmpPersonal.Tables(0).Rows(0).Item("Nation")
                        .Item("EmpBld") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpBld")
                        .Item("EmpDOB") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpDOB")
                        .Item("WheRep") = dsTempEmpPersonal.Tables(0).Rows(0).Item("WheRep")
                        .Item("DomisalPla") = dsTempEmpPersonal.Tables(0).Rows(0).Item("DomisalPla")
                        .Item("WheMarr") = dsTempEmpPersonal.Tables(0).Rows(0).Item("WheMarr")
                        .Item("DTMarr") = dsTempEmpPersonal.Tables(0).Rows(0).Item("DTMarr")
                        .Item("RepDT") = dsTempEmpPersonal.Tables(0).Rows(0).Item("RepDT")
                        .Item("EmpDOJ") = dsTempEmpPersonal.Tables(0).Rows(0).Item("EmpDOJ")
                        .Item("BnkRelNme") = dsTempEmpPersonal.Tables(0).Rows(0).Item("BnkRelNme")
                        .Item("BnkGen") = dsTempEmpPersonal.Tables(0).Rows(0).Item("BnkGen")
                        .Item("DTPromtion") = dsTempEmpPersonal.Tables(0).Rows(0).Item("DTPromtion")
                        .Item("BnkSplCat") = dsTempEmpPersonal.Tables(0).Rows(0).Item("BnkSplCat")
                        .Item("RelaBank") = dsTempEmpPersonal.Tables(0).Rows(0).Item("RelaBank")
                        .Item("PFNo") = dsTempEmpPersonal.Tables(0).Rows(0).Item("PFNo")
                        .Item("PANNo") = dsTempEmpPersonal.Tables(0).Rows(0).Item("PANNo")
                        .Item("SBNO") = dsTempEmpPersonal.Tables(0).Rows(0).Item("SBNO")
                        .Item("FamAnnuInc") = 0
                    End With
                End If

                strLclRet = objdal.FNFetchQualification(strUnqID, strCusId)
                If strLclRet(0) = "-1" Then
                    Dim dsQual As New DataSet, dsRet_Qul As New DataSet, DsTemp_Qual As New DataSet
                    DsTemp_Qual = objTDll.FnXMLToDS(strLclRet(1))

                    ' Besides the TBLCONTROL.GrdQulification_GrdXml cell below, the same grid XML
                    ' is also placed in a new unnamed one-column table that is added to ds.
                    Dim dtTem_qua As New DataTable("TBLCONTROL")
                    dtTem_qua = New DataTable
                    dtTem_qua.Columns.Add("GrdQulification_GrdXml", Type.GetType("System.String"))
                    Dim dRtem_qua As DataRow = dtTem_qua.NewRow()
                    dtTem_qua.Rows.Add(dRtem_qua)

                    Dim DtTemp As New DataTable
                    Dim dsQul_items As New DataSet

                    ' The copy is needed because a DataTable can belong to only one DataSet; it is
                    ' renamed ITEMDET inside a DataSet named NewDataSet, so the grid XML uses
                    ' those names.
                    DtTemp = DsTemp_Qual.Tables(0).Copy
                    dsQul_items.Tables.Add(DtTemp)
                    dsQul_items.Tables(0).TableName = "ITEMDET"
                    dsQul_items.DataSetName = "NewDataSet"

                    dtTem_qua.Rows(0)("GrdQulification_GrdXml") = objTDll.FnXMLInAttrFrmt(dsQul_items)
                    ' TBLCONTROL must already have the GrdQulification_GrdXml column, and likewise
                    ' GrdFamily_GrdXml and GrdLang_GrdXml below; writing to a missing column
                    ' throws.
                    ds.Tables("TBLCONTROL").Rows(0)("GrdQulification_GrdXml") = objTDll.FnXMLInAttrFrmt(dsQul_items)
                    ds.Tables.Add(dtTem_qua)

                End If

                strLclRet = objdal.FNFetchEmpDep(strUnqID, strCusId)
                If strLclRet(0) = "-1" Then

                    Dim dsdep As New DataSet, dsRet_dep As New DataSet, dsTempdep As New DataSet

                    dsTempdep = objTDll.FnXMLToDS(strLclRet(1))
                    Dim ds_retgen As New DataSet
                    dsTempdep = objTDll.FnXMLToDS(strLclRet(1))
                    Dim dtgen As New DataTable("TBLCONTROL")
                    dtgen = New DataTable
                    dtgen.Columns.Add("GrdFamily_GrdXml", Type.GetType("System.String"))
                    Dim dRgen As DataRow = dtgen.NewRow()
                    dtgen.Rows.Add(dRgen)
                    Dim DtTemp As New DataTable
                    Dim dsgenitems As New DataSet

                    ' Same copy-and-rename pattern for the objdal.FNFetchEmpDep rows, stored in
                    ' GrdFamily_GrdXml.
                    DtTemp = dsTempdep.Tables(0).Copy
                    dsgenitems.Tables.Add(DtTemp)
                    dsgenitems.Tables(0).TableName = "ITEMDET"
                    dsgenitems.DataSetName = "NewDataSet"

                    ds.Tables("TBLCONTROL").Rows(0)("GrdFamily_GrdXml") = objTDll.FnXMLInAttrFrmt(dsgenitems)

                End If

                strLclRet = objdal.FNFetchLang(strUnqID, strCusId)
                If strLclRet(0) = "-1" Then

                    Dim dslang As New DataSet, dsRet_lang As New DataSet, dsTemplang As New DataSet

                    dsTemplang = objTDll.FnXMLToDS(strLclRet(1))

                    Dim ds_retadd As New DataSet
                    dsTemplang = objTDll.FnXMLToDS(strLclRet(1))
                    Dim dtadd As New DataTable("TBLCONTROL")
                    dtadd = New DataTable
                    dtadd.Columns.Add("GrdLang_GrdXml", Type.GetType("System.String"))
                    Dim dRadd As DataRow = dtadd.NewRow()
                    dtadd.Rows.Add(dRadd)
                    Dim DtTemp As New DataTable

                    Dim dslngitems As New DataSet

                    ' Same pattern for the objdal.FNFetchLang rows, stored in GrdLang_GrdXml.
                    DtTemp = dsTemplang.Tables(0).Copy
                    dslngitems.Tables.Add(DtTemp)
                    dslngitems.Tables(0).TableName = "ITEMDET"
                    dslngitems.DataSetName = "NewDataSet"

                    dtadd.Rows(0)("GrdLang_GrdXml") = objTDll.FnXMLInAttrFrmt(dslngitems)
                    ds.Tables("TBLCONTROL").Rows(0)("GrdLang_GrdXml") = objTDll.FnXMLInAttrFrmt(dslngitems)

                End If

                Dim dsres As New DataSet

                If strAddrRet IsNot Nothing AndAlso strAddrRet(0) = "-1" Then
                    dsres = New DataSet
                    dsres = objTDll.FnXMLToDS(strAddrRet(1), "")
                    ds.Tables("TBLCONTROL").Rows(0)("EmpResadd") = objTDll.FnXMLInAttrFrmt(dsres)
                End If


                ' strLclRet now holds the FNFetchLang result, so only that last fetch decides
                ' between status "1" with V017 and status "-1"; earlier fetch failures do not
                ' change the status.
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If

            End If

            ' New record: EmpType selects both the sequence purpose and the prefix of the new
            ' employee number.
            If strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                If dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpType") = "Regular" Then
                    ' FnGetAutoNum returns the next sequence value, and Empno becomes prefix plus
                    ' that value: Contract with next value "105" gives "C105", JewelAppraiser
                    ' gives "JA105". For an EmpType outside the five listed, no sequence is drawn
                    ' and strTypeCode stays unset.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Autonum") = FnGetAutoNum(strUnqID, "Empno", "")
                    strTypeCode = "R"

                ElseIf dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpType") = "Contract" Then
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Autonum") = FnGetAutoNum(strUnqID, "Cont", "")
                    strTypeCode = "C"

                ElseIf dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpType") = "DDC" Then
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Autonum") = FnGetAutoNum(strUnqID, "DDC", "")
                    strTypeCode = "D"

                ElseIf dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpType") = "JewelAppraiser" Then
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Autonum") = FnGetAutoNum(strUnqID, "JAPP", "")
                    strTypeCode = "JA"

                ElseIf dsRtn.Tables("SAM_tEmpMaster").Rows(0).Item("EmpType") = "TemporaryStaff" Then
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Autonum") = FnGetAutoNum(strUnqID, "TEMSTAFF", "")
                    strTypeCode = "TS"

                End If

                dsRtn.Tables("SAM_tEmpMaster").Rows(0)("Empno") = strTypeCode + dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                dsRtn.Tables("SAM_tEmpMaster").Rows(0)("FamAnnuInc") = 0

            End If

            RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)

            StrRet(0) = "-1"
            ' evTaskName is changed to "ChkLstBoxLoad" in ColnEntVar before the response is built,
            ' so the response is built with that value.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection on every path; no transaction is open in this method.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

    ''' <summary>
    ''' Deletes a customer master record inside one serializable transaction. When FnCusMstAppChk
    ''' returns "-1", child records are checked first and any found come back as VALIDATION
    ''' messages; with any other answer, deletion proceeds without that check. Deletion removes
    ''' unauthorised entries and then the master via FnDelCusMst. The returned slot 0 is "-1" after
    ''' commit or "0" after rollback, and slot 1 carries the message XML of the step that decided.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim blnTran As Boolean
        Try
            Dim dsChildDet As DataSet
            Dim strMsg As String
            Dim StrRetVal(2) As String
            Dim StrFetchValue(2) As String
            Dim strAppChk As String
            Dim StrMsgPrm As String

            StrRetVal(0) = "-1"
            StrFetchValue(0) = "-1"
            dsChildDet = New DataSet
            strAppChk = "-1"
            StrCommitFld = "-1"

            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Keys come from ds's first table and the record key is BrId|CusID, for example
            ' "3|C9"; it and the menu id are written into TBLCONTROL before ds is turned into the
            ' XML passed to FnDelCusMst.
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strCusId = ds.Tables(0).Rows(0).Item("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
            ' StrDispFld is assigned here and keeps this value for later draft calls on the same
            ' instance.
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            Call objtxn.FuncCreateConnection(strUnqID, strconn)
            Call objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.tran_atomicandserializable)
            ' blnTran stays True until the commit or rollback below, so Finally rolls back if an
            ' exception escapes in between.
            blnTran = True
            strAppChk = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            If strAppChk = "-1" Then
                ' Any result other than "-1" means children exist; each listed row becomes a
                ' VALIDATION message and the delete is abandoned.
                StrRetVal = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                If StrRetVal(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                If StrRetVal(0) <> "-1" Then
                    dsChildDet = objTDll.FnXMLToDS(StrRetVal(1))
                    For IntVald = 0 To dsChildDet.Tables(0).Rows.Count - 1

                        strMsg = objTDll.FNReadResource(dsChildDet.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        StrMsgPrm = clsXMLMessage.FnAssgnMsgParam(dsChildDet.Tables(0).Rows(IntVald).Item("VALUE"), strMsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChildDet.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", StrMsgPrm)
                        StrRetVal(0) = "0"
                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Next
                Else
                    ' Unauthorised entries go first; the master is deleted only after they are
                    ' removed.
                    StrRetVal = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If StrRetVal(0) <> "-1" Then

                        StrCommitFld = "0"
                    End If

                    If StrRetVal(0) = "-1" Then
                        StrRetVal = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If StrRetVal(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrRetVal(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            StrRetVal(0) = "-1"
                            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Else
                            ' On a failed master delete its own message XML replaces strerrmsg.
                            strerrmsg = StrRetVal(1)
                            StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else
                        ' A failed unauthorised delete sets slot 0 to "1" with E001; the outer
                        ' status still becomes "0" because StrCommitFld was cleared.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        StrRetVal(0) = "1"
                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

            Else
                ' Same deletion, without the child check.
                StrRetVal = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If StrRetVal(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                If StrRetVal(0) = "-1" Then

                    StrRetVal = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If StrRetVal(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrRetVal(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                        StrRetVal(0) = "-1"
                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    Else
                        strerrmsg = StrRetVal(1)
                        StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                    StrRetVal(0) = "1"
                    StrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If

            ' Outer status: "-1" after commit and "0" after rollback, so the inner codes "0" and
            ' "1" both end up as "0".
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                blnTran = False
                StrFetchValue(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                blnTran = False
                StrFetchValue(0) = "0"

            End If
            StrFetchValue(1) = StrRetVal(1)
            Return StrFetchValue

        Catch ex As Exception
            Throw
        Finally
            If blnTran = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

#Region "Function Fnreturn List Item "
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim strArryRet As String
            Dim ColValue As New Collection()
            Dim ColPrmtr As New Collection()
            Dim dsList As New DataSet
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' A DBNull product or an empty table gives "Manual"; when the PrdID column is
                ' absent, strPrdId keeps the value the class field already held.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ColPrmtr.Add("@P_PrdID")
                ColValue.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColValue, ColPrmtr)
            strArryRet = objTDll.FnDSToXML(DsObj)
            Return (strArryRet)
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Reacts to a change in one screen control and returns strLclRet: slot 0 is "-1" when the
    ''' event passed or needed no check and "0" on a failed lookup, and slot 1 is the dsRtn response
    ''' with messages and any rebuilt TBLOMTASK rows. TXTConstCode validates the constitution,
    ''' CBOCustomerType rebuilds the member and constitution tasks, and TXTPrdID validates the
    ''' product and refreshes share type and charge ids.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object
        Try
            Dim dsConst As New DataSet
            Dim dsShrMemType As DataSet
            Dim objConstCode As Object
            Dim strConsType As String
            Dim StrMsgPrm As String

            ' strLclRet is the class field; it is reset to success first because the
            ' CBOCustomerType path never writes it.
            strLclRet(0) = "-1"
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These reads need CUS_tCusMst and CUS_tShrAcctMst with a row 0 in dsRtn for every
            ' event, whichever control raised it.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
            objConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' A non-empty code is looked up, and any row found means valid; Individual maps to "I"
            ' and everything else to "O", and the raw ConstType is kept in TBLCONTROL.ConstypeHdn
            ' for the TXTPrdID event.
            If objConstCode <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, objConstCode)
                dsConst = objTDll.FnXMLToDS(strLclRet(1))
                If dsConst.Tables.Count > 0 AndAlso dsConst.Tables(0).Rows.Count > 0 Then
                    strLclRet(0) = "-1"
                Else
                    strLclRet(0) = "0"
                End If
                If strLclRet(0) = "-1" Then
                    dsConst = objTDll.FnXMLToDS(strLclRet(1))
                    If dsConst.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConsType = "I"
                    Else
                        strConsType = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsConst.Tables(0).Rows(0).Item("ConstType")
                    ' FntaskMember must run before Fntask because it rebuilds TBLOMTASK from
                    ' scratch and Fntask appends to it; when CustomerType is neither Member nor
                    ' Non Member the table is not rebuilt and Fntask appends to the existing one.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", "")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If
                    Fntask(dsRtn, "", strConsType)
                Else
                    ' Invalid code: V002 with the ConstCode caption as its parameter, and status
                    ' "0".
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    StrMsgPrm = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgPrm)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem", "")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem", "")
                End If
                ' The customer-type event always applies the "I" layout, regardless of
                ' ConstypeHdn.
                Fntask(dsRtn, "", "I")
            End If

            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                ' FuncIsValidProduct's result replaces strLclRet; "-1" means the product is valid.
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    dsShrMemType = New DataSet
                    dsShrMemType = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")))
                    If dsShrMemType.Tables.Count > 0 Then
                        ' WhetherRepatriate and ShrType come from the product's first row; the
                        ' ConstypeHdn left by an earlier TXTConstCode event decides between "I"
                        ' and "O" here.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsShrMemType.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsShrMemType.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConsType = "I"
                        Else
                            strConsType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If
                        Fntask(dsRtn, "", strConsType)
                    End If
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' Slot 0 is a string compared with the number -1; with Option Strict Off the
                    ' string is converted to a number for the comparison.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        ' The charge ids are joined with "|" and replace the value already in
                        ' the cell. Ids C1, C2 and C3 on an empty cell give "C1|C2|C3". An
                        ' existing value "X" would also give "C1|C2|C3".
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    ' A valid product always ends with status "-1", even when the charge lookup
                    ' does not return "-1".
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    StrMsgPrm = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrMsgPrm)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' Whatever path ran, slot 1 is rebuilt from dsRtn and the accumulated messages,
            ' replacing any message text stored there.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends one TBLOMTASK row per constitution-dependent control to ds; ds must already hold
    ''' TBLOMTASK with the columns FntaskMember adds. Flags follow the order ENABLE, VISIBLE,
    ''' READONLY, ROWHIDE, CLEARCTL. strCons "I" shows the controls and other values hide their
    ''' rows; mode U or H makes them read-only, and AM also appends TXTConstCode and TXTPrdID as
    ''' enabled, visible and read-only. Returns Nothing; the change is made in ds.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
            End If
            ' Editable with "I": enable and visible "y". Editable otherwise: enable and visible
            ' "n" with rowhide "y". Read-only with "I": enable "n", visible and readonly "y".
            ' Read-only otherwise: readonly and rowhide "y".
            If strmode <> "ReadOnly" Then
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If
            Else
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                Else
                    FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK in ds and appends member-related control rows. The table must exist
    ''' beforehand, since DataTableCollection.Remove by name throws when it does not. Mem shows the
    ''' member controls (disabled in read-only mode), NonMem hides their rows, and any other value
    ''' leaves the table with only its blank first row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim dcCols As DataColumnCollection
            Dim drTask As DataRow
            Dim strTask As String
            ds.Tables.Remove("TBLOMTASK")
            ' The blank first row is added before the columns and stays blank, because FnTaskGroup
            ' with IsNewDataRow True always appends: after the rebuild the first control lands in
            ' row index 1.
            ds.Tables.Add("TBLOMTASK")
            drTask = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(drTask)
            dcCols = ds.Tables("TBLOMTASK").Columns
            With dcCols
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            strTask = ""
            If strCusType = "Mem" Then
                strTask = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strTask = "HideMemDet"
            Else
                strTask = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strTask = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    ' CUS_tShrAcctMst needs a row 0; "Yes" in WhetherRepatriate shows the six
                    ' controls listed below, and any other value hides their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                Else
                    FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    End If
                End If
            ElseIf strTask = "HideMemDet" Then
                ' NonMem: every member control gets a hidden row with VISIBLE "n" and ROWHIDE "y",
                ' while ENABLE stays "y".
                FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
            End If
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow True it appends a row and
    ''' writes there; with False it overwrites the current last row, which throws when the table is
    ''' empty. A Char flag left at its default or a FocusToCtlID left Nothing or "" is written as ""
    ''' rather than skipped. Returns Nothing.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False) As Object
        Try
            Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim drTask As DataRow
            If IsNewDataRow Then
                intRow = intRow + 1
                ' intRow equals Rows.Count at this point, so this test is always true and a new
                ' row is added.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                    drTask = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intRow)("CTLID") = CtlID
            ' Nothing converts to Chr(0) for a Char, so this test fails only for an omitted
            ' argument or an explicit Chr(0).
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

#Region "FnSetAutoNum & FnGetAutoNum region starts here"

    ''' <summary>
    ''' Draws the next value for strPurpose and the branch, then passes it to SetNextValue; when the
    ''' result's Changed column is not "0", that result's Value is returned instead. Returns Nothing
    ''' when the next-value XML has no table or no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
        Try
            Dim dsNext As New DataSet
            Dim dsSet As New DataSet
            Dim strVal As String
            With objseq
                dsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsNext.Tables.Count > 0 Then
                    If dsNext.Tables(0).Rows.Count > 0 Then
                        strVal = dsNext.Tables(0).Rows(0)("Value")
                        dsSet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID))
                        If dsSet.Tables(0).Rows(0)("Changed") <> "0" Then
                            strVal = dsSet.Tables(0).Rows(0)("Value")
                        End If
                        Return strVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the next value for strPurpose without the SetNextValue step FnSetAutoNum adds. The
    ''' returned XML must contain a table; an empty table gives Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
        Try
            Dim dsNext As New DataSet
            Dim strVal As String
            With objseq
                dsNext = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsNext.Tables(0).Rows.Count > 0 Then
                    strVal = dsNext.Tables(0).Rows(0)("Value")
                    Return strVal
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Turns the address row in strAddsXml into attribute-format XML stamped for the operation. For
    ''' NC, GC and A it calls FnChkApprv for the menu: "0" stamps an automatic approval (approver
    ''' "Auto", date, APPROVE Y, REJECT N, SENDTOEDIT N), and PURPOSE, ID and SUBID are stamped as
    ''' well. MC stamps only LSTMODBY and LSTMODDT. Every operation gets CRTDBY and CRTDDT.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsAdds As New DataSet
            Dim ArrApprv() As String
            Dim strRetXml As String
            ReDim ArrApprv(2)
            dsAdds = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                ArrApprv = objuna.FnChkApprv(strUnqID, StrMnuId)
                If ArrApprv(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these "" stamps only make sure the
                    ' columns exist: a newly added column stays DBNull and an existing one keeps
                    ' its value. The pending row therefore ends up with APPROVE N and SENDTOEDIT
                    ' Y.
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                ArrApprv = objuna.FnChkApprv(strUnqID, StrMnuId)
                If ArrApprv(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' For A with any other FnChkApprv answer, the row is marked approved without
                    ' approver stamps.
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")
            strRetXml = objTDll.FnXMLInAttrFrmt(dsAdds)
            Return strRetXml
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets column ItmName to ItmVal on every row of the table named TblNumber, adding the column
    ''' as String when it is missing. An empty ItmVal writes nothing: on a two-row table "Y" fills
    ''' both rows, while "" only adds the column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef dsTarget As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0") As Object
        Dim intRow As Integer
        Try
            If Not dsTarget.Tables(TblNumber).Columns.Contains(ItmName) Then
                dsTarget.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intRow = 0 To dsTarget.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        dsTarget.Tables(TblNumber).Rows(intRow)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                For intRow = 0 To dsTarget.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        dsTarget.Tables(TblNumber).Rows(intRow)(ItmName) = ItmVal.ToString
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds column ItmName to the first table and sets it on row 0 only; Columns.Add throws when
    ''' the column already exists, and row 0 must exist.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef dsTarget As DataSet, ByVal ItmName As String, ByVal ItmVal As String) As Object
        Try
            dsTarget.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            dsTarget.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same effect as FnAssignToDS, but the column is found by comparing each ColumnName with = in
    ''' a loop before adding it. The approval path uses it to stamp dssupd's values onto CUS_tCusMst
    ''' and the ITEMDET grids.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef dsTarget As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0") As Object
        Dim blnFound As Boolean = False
        Try
            Dim intCnt As Integer
            For intCnt = 0 To dsTarget.Tables(StrTblNum).Columns.Count - 1
                If dsTarget.Tables(StrTblNum).Columns(intCnt).ColumnName = strItmName Then
                    blnFound = True
                    Exit For
                End If
            Next
            If Not blnFound Then
                dsTarget.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For intCnt = 0 To dsTarget.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then
                    dsTarget.Tables(StrTblNum).Rows(intCnt)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        End Try
        Return Nothing
    End Function


End Class
End Namespace
