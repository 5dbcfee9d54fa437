#Region "Namespace"
Imports WELNONOFRW.FRW
Imports WELNONO.DAL_CustInfo
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess



Imports System
Imports System.Data
Imports System.Data.DataTableReader
Imports System.DBNull
Imports System.Xml
Imports System.Collections.Generic
Imports System.EventArgs
Imports System.ComponentModel


Imports System.Drawing
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports TTDataAccess


#End Region

Namespace OM_CustInfo

Public Class OM_BrMaster

#Region "Class OM_BrMaster"

    '----------Default Declarations--------------------------
    Private objBbkConfig As WELNONOFRW.FRW.CBS_Config.CBS_Config = New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Business-layer object; FnFetchFrmDB copies the screen schema and caption into it for the
    ''' modify, view and new operations.
    ''' </summary>
    Dim objBL As BL_CustInfo.clsBL_BrMaster = New BL_CustInfo.clsBL_BrMaster
    ''' <summary>
    ''' Draft store used by the NF branch of FnSetToDB (insert a draft) and the GF branch (update a
    ''' draft by its primary key).
    ''' </summary>
    Dim objdraft As TTDraft.DAL_Draft = New TTDraft.DAL_Draft

    'DAL
    Dim objdal As DAL_CustInfo.clsDAL_BrMaster = New DAL_CustInfo.clsDAL_BrMaster
    ''' <summary>
    ''' Composite list-item source; FnRtnListItem calls FuncInitComp on it before asking for list
    ''' rows.
    ''' </summary>
    Dim ObjWELNONO As DAL_WELNONO.clsWELNONO = New DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' Conversion helper used throughout: FnDSToXML and FnXMLToDS move between datasets and XML,
    ''' FnXMLInEltFrmt and FnXMLInAttrFrmt switch grid XML between element and attribute form, and
    ''' FNReadResource looks up message text by code and language.
    ''' </summary>
    Dim objTDll As TTDeveloper.StrManip = New TTDeveloper.StrManip

    ''' <summary>
    ''' Reads and changes named entries such as "evUsrId" or "evTaskName" inside the ColnEntVar
    ''' entity collection.
    ''' </summary>
    Dim objWELNONOGEN As WELNONOGEN.clsWELNONOGEN = New WELNONOGEN.clsWELNONOGEN

    ''' <summary>
    ''' Parses screen XML into a dataset plus ColnEntVar and serializes them back with the message
    ''' string attached; FuncAppendMessage adds one coded message to that string.
    ''' </summary>
    Dim objXMLMsg As TTXMLMessage.clsXMLMessage = New TTXMLMessage.clsXMLMessage

    ''' <summary>
    ''' Connection and transaction manager keyed by strUnqID. Every public method pairs
    ''' FuncCreateConnection with FuncCloseConnection in Finally, so the same key has to be used for
    ''' the whole call.
    ''' </summary>
    Dim objtxn As DAComCon = New DAComCon
    ''' <summary>
    ''' Sequence-number source behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As TTSeqCreator.DAComCon_SeqCreator = New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Pending-record store: approval, rejection and deletion of unauthorized records, plus
    ''' FnChkApprv, which tells FnAssignAddsToDS whether a menu needs approval.
    ''' </summary>
    Dim objuna As TTUnAuthorized.TTUnAuthorized = New TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Receives the address rows assembled in the approval branch of FnSetToDB through FuncSetToDB.
    ''' </summary>
    Private objadd As DAL_Address = New DAL_Address

    ''' <summary>
    ''' Entity collection filled by FuncGetXMLString and read by FnRtnEntColValue; it is a class
    ''' field shared by every method, so each call overwrites what the previous call left.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Working screen dataset, refilled from the incoming XML by FnInitPage, FnSetToDB,
    ''' FnFetchFrmDB and FnCallFrmUIEvent and serialized back as the reply.
    ''' </summary>
    Dim dsRtn As DataSet = New DataSet
    Dim dsBy As DataSet = New DataSet
    ''' <summary>
    ''' Second parse target for the incoming XML; FnAssgnEvToStr fills it, the GF draft branch
    ''' serializes it, and FnFetchFrmDB and FnDeleteFrmDB build their replies from it.
    ''' </summary>
    Dim ds As DataSet = New DataSet
    Dim DsSel As DataSet = New DataSet
    Dim dss As DataSet = New DataSet
    Dim dsdraft As DataSet = New DataSet
    Dim dsChrgTmp As DataSet = New DataSet
    ''' <summary>
    ''' During approval, holds a copy of the pending record's screen dataset, which is stamped and
    ''' then written through FuncCUS_sUPDCusMst.
    ''' </summary>
    Dim dsnew As DataSet = New DataSet
    Dim DsObj As DataSet = New DataSet
    Dim dsAddRef As DataSet = New DataSet
    ''' <summary>
    ''' Gets a one-row ITEMDET table during approval; each address row is copied into that single
    ''' row before being serialized.
    ''' </summary>
    Dim dsAdd As DataSet = New DataSet
    Dim dsDesc As DataSet = New DataSet
    Dim dssnew As DataSet = New DataSet
    ''' <summary>
    ''' During approval, holds the row returned by FnApprove: column 0 carries the record XML and
    ''' the columns after it are copied onto the rebuilt datasets.
    ''' </summary>
    Dim dssupd As DataSet = New DataSet
    Dim dsreturn As DataSet = New DataSet

    ''' <summary>
    ''' dradd is the single ITEMDET row of dsAdd that every address row is written into in turn.
    ''' </summary>
    Dim DRW, dradd As DataRow

    Dim _ParentMnuId As String
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String

    Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems As String
    Dim StrChrgId, strapprove, strPKID As String
    Dim StrBrId, strchecksum As String
    ''' <summary>
    ''' Commit decision for FnSetToDB and FnDeleteFrmDB: "-1" commits and "0" rolls back. Both
    ''' methods reset it to "-1" at the start, and any failing step sets it to "0".
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime, strerrmsg, strlang As String
    ''' <summary>
    ''' strOPRTN is the operation tag from evOprtnTag that picks the branch in each entry point;
    ''' strUnqID is the connection key built in FnAssgnEvToStr.
    ''' </summary>
    Dim strTblName, strOPRTN, strUnqID As String
    Dim strScrMnVal, strMsgID As String
    Dim StrFldNm, StrtblNm As String
    Dim mode, strconn As String
    Dim strPrdId As String
    Dim StrDispFld, strCusId As String
    Dim StrMsgParam, strscreenxml As String
    Dim StrOprBrId As String
    ''' <summary>
    ''' strtxnflag is "Y" while FnSetToDB has a transaction open and "N" once it is committed or
    ''' rolled back; the Finally block rolls back only while it is still "Y".
    ''' </summary>
    Dim strtxnflag, strScrID As String

    ''' <summary>
    ''' Hold the Boolean results of the create-connection and begin-transaction calls.
    ''' </summary>
    Dim tranmode1, tranmode2 As Boolean

    ''' <summary>
    ''' Shared result array; a bound of 2 gives slots 0 to 2, and the methods fill slot 0 (status)
    ''' and slot 1 (XML).
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2), strChargeID(2) As String
    Dim Ret(2), RetDesc(2) As String
    Dim strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String

    ''' <summary>
    ''' inti is the counter of the charge-ID loop in FnCallFrmUIEvent; FnAssignToDS also uses it as
    ''' the row index when the target column already exists.
    ''' </summary>
    Dim inti, IntVald As Integer

#End Region

#Region " FnInitPage "       'Called  on  initial  page load

    ''' <summary>
    ''' Function  called  on  Page_Load
    ''' </summary>
    ''' <param name="strXml">string containing Screen Control Field Information
    ''' </param>
    ''' <returns>string  containing  Screen  Control  Field  Informaiton  along with  default  values  from DB  based on unique  id  passed in</returns>
    ''' <remarks>string  of   type   XML  is  the  input  parameters ,string of type XML  is  the  output and passed to UI based on which the screen
    ''' control  fields  will  be  assigned  the  values</remarks>

    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' Prepares a blank screen. The XML is parsed twice: first into a local dataset to fill the
        ' entity fields, then into dsRtn, whose BranchId is set to 0 before the XML is rebuilt and
        ' returned with status "-1".
        Try
            Dim dsDetail As DataSet = New DataSet
            ' Local array that hides the class field of the same name, so repeated calls do not
            ' share this result.
            Dim StrRetLcl(2) As String

            dsDetail.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, dsDetail)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Gives the new screen a BranchId of 0; FnFetchFrmDB's "N" branch later replaces it
            ' with a sequence value.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") = 0
            ' The connection is opened and closed right away with no database work in between.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            StrRetLcl(0) = "-1"
            StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRetLcl

        Catch
            Throw

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Plain property over _ParentScrId, set by the caller.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value

        End Set
    End Property

    ''' <summary>
    ''' Plain property over _ParentMnuId, set by the caller.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            'Property get statements
            ParentMnuId = _ParentMnuId

        End Get
        Set(ByVal Value As String)
            'Property set statements
            _ParentMnuId = Value

        End Set
    End Property

    ''' <summary>
    ''' Plain property over _ParentXML, set by the caller.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property

#Region " FnAssgnEvToStr "       'Called  to populate evStr Variables

    ''' <summary>
    ''' Called  to populate  evStr Variables
    ''' </summary>
    ''' <param name="strXML">string containing Screen Control Field Information</param>
    ''' <param name="Coln">Called with a collection object containing evCol objects</param>
    ''' <param name="DS">Called with a Screen Control Field Information in the form of dataset</param>
    ''' <remarks>string of type XML  is  the  input paramer ,string  array  of type and dataset is passed to the fucntion on Call</remarks>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

        ' Parses the XML into DS and the shared ColnEntVar (the class field is used directly, and
        ' every caller passes that same field as Coln), then copies the session entity values into
        ' class fields. Every entry point relies on this happening first.
        Try

            'Call  from  Populate Dataset
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

            ' The connection string is read again from configuration on every call, before any
            ' FuncCreateConnection.
            strconn = objBbkConfig.GetCnStr

            'Populating the general values to the Screen variables

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            ' User, date-time and menu read here make up strUnqID below, so two calls from the
            ' same user, menu and date-time share a connection key.
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' After this read, strUnqID is built as user & menu & date-time with all spaces
            ' removed; for example user "ab", menu "m 7" and date-time "123 45" give "abm712345".
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

            'Creating the unique ID with the above values
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            'Replacing the space with ""
            strUnqID = Replace(strUnqID, " ", "")

        Catch ex As Exception
            '***************************
            Throw
            '***************************
        End Try
    End Function

#End Region

#Region "FnSetToDB"     'Called   during save,modify,enquiry,delete,authorize and reject

    ''' <summary>
    ''' Called   during save,modify,enquiry,delete,authorize and reject
    ''' </summary>
    ''' <param name="strXml">string containing Screen Control Field Information along with updated values and operation type
    ''' </param>
    ''' <returns>"-1" for success,0 for failure,2 for authorize rule not satisyfied 9xxx for validation errors 6xxx for process errors</returns>
    ''' <remarks>string of type XML  is  the input paramer ,integer is the return value on call return</remarks>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

        ' Save-side dispatcher. The operation tag chooses NC/GC (insert branch master), MC (update
        ' branch master), NF/GF (insert or update a draft), A (approve a pending record) or R
        ' (reject it). NC, GC and MC return inside Try; the others reach the shared tail at the
        ' end. Finally still runs for the early returns, so the connection is always closed.
        Try

            Dim dss As DataSet = New DataSet
            Dim ds1 As DataSet = New DataSet

            Dim dsPack As DataSet = New DataSet
            Dim dsCusType As DataSet = New DataSet
            ' Fixed "0" placed inside the customer ID generated during approval.
            Dim sr As String = "0"

            ' Starts every call in the commit state, since the field persists between calls on the
            ' same instance.
            StrCommitFld = "-1"


            ' The first parse fills ds and the entity fields (including strOPRTN); the second
            ' fills dsRtn, which most branches serialize and return.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)


            'Populating the entity variables with the datas from the screen

            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            ' Primary key of the pending or draft record; the GF branch uses it to find the draft
            ' to update.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            ' The branch ID doubles as the screen key that identifies draft and unauthorized
            ' records for this screen.
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            strTblName = dsRtn.Tables(0).TableName

            ' Opens the connection for strUnqID; FnAssgnEvToStr must already have set strconn and
            ' strUnqID.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' Replaces the evBrId value read in FnAssgnEvToStr, so draft and unauthorized-record
            ' calls below always get "1" as the operating branch.
            StrOprBrId = "1"
            ' Insert path. The whole dsRtn is sent as XML to FnInsBrMst, and the stored routine
            ' does the master insert and checks; here a status of "0" is treated as success, while
            ' the MC branch below tests for "-1".
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                '---New branch insertion---   Master  table insert  and  check in DB sp performs the operations                  
                Dim stxml1 As String = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnInsBrMst(strUnqID, StrBrId, stxml1)
                If strLclRet(0) = "0" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)

                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                ' Reply XML is built from dsRtn plus the message, and status "-1" or "0" goes in
                ' slot 0.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "MC" Then

                Dim stxml1 As String = objTDll.FnDSToXML(dsRtn)
                ' Update path: the same dataset XML goes to FnUpdateBrMst, and "-1" means success
                ' and commit.
                strLclRet = objdal.FnUpdateBrMst(strUnqID, StrBrId, stxml1)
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

            ElseIf strOPRTN = "NF" Then

                'Draft  portion

                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, 4096)
                ' Marks the transaction as open so that an exception before the commit makes
                ' Finally roll it back.
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(dsRtn)

                ' Saves the whole screen XML as a draft keyed by menu, screen key and branch,
                ' together with the display field, user and date-time.
                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                ' A successful draft write appends P005 and sets status "-1"; otherwise E001 and
                ' "0". The commit below follows the same flag, and the branch then falls to the
                ' shared reply at the end.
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
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, 4096)
                strtxnflag = "Y"
                ' Unlike the NF branch, the draft update serializes ds (the first parse of the
                ' XML) rather than dsRtn.
                strscreenxml = objTDll.FnDSToXML(ds)

                ' Updates the existing draft found by strPKID rather than inserting a new one.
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
                Dim stradd1, strEMSAcc As String
                Dim mstID As String
                Dim dsAcc As DataSet
                Dim objValue As Object
                ' Approval path. FnApprove's code in strAppRet(0) picks the outcome: "1" writes
                ' the record; "2" only adds P014 and still commits; "3" and "5" add P007 or P008
                ' and roll back; "4" runs the child-approval check and removes the pending record.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, 4096)
                strtxnflag = "Y"
                ' Runs inside the transaction begun just above, so the approval, the customer
                ' update, the removal of the pending record and the address write commit or roll
                ' back together.
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                If strAppRet(0) = "1" Then

                    Dim dsResult As New DataSet
                    ' Two-level unpacking: strAppRet(1) is XML whose first row and column hold
                    ' another XML string, the pending screen dataset. That inner XML is parsed and
                    ' copied into dsnew.
                    dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                    dsResult = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                    dsnew = dsResult.Copy
                    '------  assig unauth  values to  ds   corresponding to  db tbl rcd
                    For intCnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(intCnt).ToString, dssupd.Tables(0).Rows(0)(intCnt), "CUS_tCusMst")
                    Next

                    '---- Data grid handling---

                    objValue = dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                    ' Detail grid XML is parsed, turned into element form and reparsed so its
                    ' table can be renamed ITEMDET, stamped with the approval columns, then stored
                    ' back in attribute form. Nothing happens when the grid is empty or has no
                    ' rows.
                    If objValue <> "" Then
                        dsPack = objTDll.FnXMLToDS(objValue, "")
                        If dsPack.Tables.Count > 0 Then
                            If dsPack.Tables(0).Rows.Count > 0 Then
                                objValue = objTDll.FnXMLInEltFrmt(dsPack)
                                dsPack = objTDll.FnXMLToDS(objValue, "")
                                dsPack.Tables(0).TableName = "ITEMDET"
                                For intCnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                                    FnAssignToDSApp(dsPack, dssupd.Tables(0).Columns(intCnt).ToString, dssupd.Tables(0).Rows(0)(intCnt), "ITEMDET")
                                Next
                                dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsPack)
                            End If
                        End If
                    End If
                    '-----Datagrid handling
                    objValue = dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                    ' Same round trip for the member-type grid, but it runs whenever the XML is
                    ' non-empty, with no check on table or row count.
                    If objValue <> "" Then
                        dsCusType = objTDll.FnXMLToDS(objValue, "")
                        objValue = objTDll.FnXMLInEltFrmt(dsCusType)
                        dsCusType = objTDll.FnXMLToDS(objValue, "")
                        dsCusType.Tables(0).TableName = "ITEMDET"
                        For intCnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsCusType, dssupd.Tables(0).Columns(intCnt).ToString, dssupd.Tables(0).Rows(0)(intCnt), "ITEMDET")
                        Next
                        dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsCusType)
                    End If

                    ' The DAL needs the screen schema before FuncCUS_sUPDCusMst serializes and
                    ' processes dsnew.
                    objdal.ScrXmlSchema = _ScrXmlSchema


                    ' Flags passed to FuncCUS_sUPDCusMst for approval; the reject branch passes
                    ' "R" and "N" in the same positions.
                    Dim strConType As String = "N"
                    Dim strmod As String = "Y"
                    Dim strCusId As String = dsRtn.Tables(0).Rows(0)("CusId")
                    Dim TranAutoNum As String = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                    ' Looks up the constitution code to get its type: "Individual" maps to "I",
                    ' "Institution" to "N", and anything else to "T". The lookup must return at
                    ' least one row.
                    Dim dsCFG As DataSet = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")), "")
                    Dim strConstType As String = dsCFG.Tables(0).Rows(0)("ConstType")
                    Dim strCtype As String
                    If strConstType = "Individual" Then
                        strCtype = "I"
                    ElseIf strConstType = "Institution" Then
                        strCtype = "N"
                    Else
                        strCtype = "T"
                    End If

                    ' Left-pads the branch ID with zeros to three characters: "7" becomes "007"
                    ' and "42" becomes "042"; "123" or longer stays as it is, and an empty ID
                    ' becomes "00".
                    If (Len(StrBrId)) <= 1 Then
                        StrBrId = "00" & StrBrId
                    ElseIf (Len(StrBrId) >= 2 And Len(StrBrId) < 3) Then
                        StrBrId = "0" & StrBrId

                    End If

                    Dim stCode As String

                    ' Share type from the product lookup in FnCallFrmUIEvent: "ASREP" or "ASINST"
                    ' in any letter case gives "A", exactly "BS" gives "B", and anything else
                    ' gives "N".
                    stCode = dsnew.Tables("TBLCONTROL").Rows(0)("ShrType")
                    If UCase(stCode) = "ASREP" Or UCase(stCode) = "ASINST" Then

                        stCode = "A"
                    ElseIf stCode = "BS" Then

                        stCode = "B"
                    Else
                        stCode = "N"

                    End If

                    ' Customer ID = share code, padded branch, constitution letter, "0", auto
                    ' number. For example "BS", branch "7", Individual and auto number "15" give
                    ' "B007I015".
                    mstID = stCode & StrBrId & strCtype & sr & TranAutoNum


                    ' When the generated ID differs from the one on screen, it is stored in
                    ' NewCusID and a P010 message with the new ID is added. The caption is passed
                    ' twice, joined by "|", as the message parameters.
                    If strCusId.Trim <> mstID.Trim Then
                        dsnew.Tables("TBLCONTROL").Rows(0)("NewCusID") = mstID.Trim
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & mstID, "")

                    End If

                    ' Approval date and user are stamped on the charges table only when at least
                    ' one charge ID is selected.
                    SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                    If SelectedItems <> "" Then
                        FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                        FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                    End If

                    ' Writes the approved customer record from dsnew. The AllowOverride string and
                    ' the screen caption are passed through, and the DAL can return an error
                    ' message in strLclRet(1).
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strConType, strmod, strOPRTN, _ScrXmlCaption)
                    ' Can overwrite strLclRet: on child-approval errors slot 0 becomes "0" and
                    ' slot 1 the combined messages, which then drives the rollback below.
                    FnChkChildApproval(strUnqID, ds, strLclRet)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    ' Early exit on failure: the DAL message replaces strerrmsg, the dsRtn XML is
                    ' returned with the failing status, and Finally closes the connection.
                    If StrCommitFld = "0" Then

                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        Return strLclRet 'Used for disabling the confirm save button

                    Else
                        ' The pending record is removed only after the customer update succeeded,
                        ' and both steps share one transaction.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        ' The first column of TBLCONTROL carries the address rows as XML; nothing
                        ' is written for addresses when it is empty.
                        If strLclRet(0) = "-1" Then

                            dsAcc = dsnew.Copy
                            strEMSAcc = dsAcc.Tables("TBLCONTROL").Rows(0).Item(0)

                            If strEMSAcc <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strEMSAcc, "")
                                strEMSAcc = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(strEMSAcc, "")

                                ' Every address row is copied into the single ITEMDET row, with
                                ' columns created on the first pass only. On that pass the
                                ' approval columns from dssupd are also added; because they are
                                ' new columns, FnAssignToDS fills them on every row.
                                dsAdd.Tables().Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow()
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""

                                For i As Integer = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For j As Integer = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If i = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(i)(j)
                                    Next
                                    If i = 0 Then
                                        For intCnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(intCnt).ToString, dssupd.Tables(0).Rows(0)(intCnt), "ITEMDET")
                                        Next
                                    End If


                                    ' Each address row becomes its own attribute-format XML
                                    ' fragment; FnAssignAddsToDS stamps it and the stamped
                                    ' fragments are concatenated.
                                    strEMSAcc = objTDll.FnXMLInAttrFrmt(dsAdd)

                                    stradd1 = FnAssignAddsToDS("CUS", strCusId, "1", strEMSAcc, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd = stradd & stradd1
                                Next
                                ' Strips each fragment's NewDataSet wrapper and wraps everything
                                ' once, so two fragments give one NewDataSet element holding two
                                ' ITEMDET elements.
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                ' Writes all addresses in one call; any status other than "-1"
                                ' switches the transaction to rollback.
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                        ' P003 when everything in the approval succeeded, otherwise E001.
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                    End If
                ElseIf strAppRet(0) = "2" Then

                    ' Code "2" adds only a message; StrCommitFld stays "-1", so the transaction
                    ' still commits.
                    strMsgID = "P014"

                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                    StrCommitFld = "0"
                ElseIf strAppRet(0) = "4" Then

                    ' Code "4" checks child approvals for the screen data; if the check passes,
                    ' the pending record is deleted and V040 is added.
                    strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)

                    FnChkChildApproval(strUnqID, ds, strLclRet)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    ' On failure, rolls back here with status "0"; StrCommitFld is also "0", so
                    ' the shared step below takes its rollback path as well.
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                        StrCommitFld = "0"
                    End If
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        strMsgID = "V040"
                    End If

                ElseIf strAppRet(0) = "5" Then

                    ' Code "5" adds P008 and forces a rollback.
                    strMsgID = "P008"
                    StrCommitFld = "0"

                End If


                ' No message is added when strMsgID is empty.
                If strMsgID = "" Then
                    strerrmsg = strerrmsg
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                End If

                ' Single commit-or-rollback point for the approval outcomes that did not return
                ' early, setting the final status.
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

                ' Reject path: FnReject runs first, and the customer record is updated only if it
                ' returns "-1".
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, 4096)
                strtxnflag = "Y"
                Dim dsRej() As String

                dsRej = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                If dsRej(0) = "-1" Then
                    Dim strFlag1 As String
                    Dim strmode As String
                    strFlag1 = "R"
                    strmode = "N"

                    ' Same DAL call as approval, but with the flags "R" and "N" and an empty
                    ' caption, applied to dsRtn.
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strFlag1, strmode, strOPRTN, "")
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrCommitFld = "-1" Then

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                Else
                    ' A failed reject passes FnReject's own status code back to the caller and
                    ' rolls back.
                    StrCommitFld = "0"
                    StrRet(0) = dsRej(0)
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
            ' Shared reply for the NF, GF, A and R branches and for any unmatched tag: the dsRtn
            ' XML with all collected messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            '---------------------------
            Throw
            '---------------------------
        Finally
            ' Rolls back a transaction that is still open after an exception, then always closes
            ' the connection.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

    '-------------------------------------------------------------

#Region "FnChkChildApproval"

    ''' <summary>
    ''' Checks the child approval of the share account and appends the returned errors to the message
    ''' </summary>
    ''' <param name="strUnqID">Unique ID value</param>
    ''' <param name="ds">dataset containing the customer and share account details</param>
    ''' <param name="strLclRet">status and message, updated with the errors found</param>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        ' Checks dependent share-account approval and adds each problem found to the caller's
        ' status array, which is passed ByRef. It reads branch, product and account from the ds
        ' passed in and the business date from the entity collection.
        Try
            Dim dsChild As DataSet

            Dim intCnt As Integer
            Dim LinCnt As Integer
            Dim lstApprvdDt As String
            Dim StrAccID As String
            Dim strRetLcl(2) As String
            Dim strUsrMsg As String


            ' The business date is passed as the last-approved date for the check.
            lstApprvdDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            'Populating the entity variables with the datas from the screen
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

            StrAccID = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            strRetLcl = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrAccID, lstApprvdDt)

            ' If the caller already failed, its message seeds strerrmsg so the child errors are
            ' appended after it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)

            End If

            dsChild = New DataSet

            ' Status "0" from the check means it returned error rows. Each row's ERRORNO selects a
            ' message resource, and its VALUE fills in the parameters. Every row sets the caller's
            ' status to "0" and its message to the growing text; with no rows the caller's array
            ' is left unchanged.
            If strRetLcl(0) = "0" Then
                dsChild = objTDll.FnXMLToDS(strRetLcl(1), "")
                intCnt = dsChild.Tables(0).Rows.Count - 1
                For LinCnt = 0 To intCnt
                    strLclRet(0) = strRetLcl(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChild.Tables(0).Rows(LinCnt)("ERRORNO"), strlang, "MSG")
                    strUsrMsg = clsXMLMessage.FnAssgnMsgParam(dsChild.Tables(0).Rows(LinCnt)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChild.Tables(0).Rows(LinCnt)("ERRORNO"), "ERROR", strUsrMsg, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As Exception
            '***************************
            Throw
            '***************************
        End Try
    End Function

#End Region

    '------------------------------------------------------------
#Region "FnFetchFrmDB"      'Called for modify,enquiry cases
    ''' <summary>
    ''' Called   during modify, enquiry cases
    ''' </summary>
    ''' <param name="strXml">string containing Screen Control Field Information along with unique field sused for fetching data 
    ''' from  the  tables and the  operation type</param>
    ''' <returns>"-1" for success,0 for failure and the values fetched in string format</returns>

    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' Loads data for the screen. M or V read the branch master into ds and return it; N
        ' assigns a new branch number into dsRtn. Every other tag returns dsRtn unchanged, with
        ' the ChkLstBoxLoad task name set.
        Try

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            'Populating the entity variables with the datas from the screen
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")

            ' Connection used by FnFetchBrMst or by the sequence and description calls below;
            ' Finally closes it.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "M" Or strOPRTN = "V" Then
                'Modify mode
                'Populate branch details from DB 
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' The fetched values are copied into ds, not dsRtn, so this branch builds its
                ' reply from ds.
                strLclRet = objdal.FnFetchBrMst(strUnqID, StrBrId)
                If strLclRet(0) = "-1" Then
                    Dim dsBrchMst As New DataSet
                    Dim dsBrchAdd As New DataSet
                    Dim dsFinalXml As New DataSet

                    ' Column names are remapped: BrID goes to BranchID, BrName to Branch,
                    ' AlterBrID to BrCode and Category to BrCatg; the allowance columns keep their
                    ' names.
                    dsFinalXml = objTDll.FnXMLToDS(strLclRet(1), "")
                    Dim drBranchMst As DataRow = ds.Tables("TBLCONTROL").Rows(0)
                    drBranchMst.Item("BranchID") = dsFinalXml.Tables(0).Rows(0)("BrID")
                    drBranchMst.Item("Branch") = dsFinalXml.Tables(0).Rows(0)("BrName")
                    drBranchMst.Item("BrCode") = dsFinalXml.Tables(0).Rows(0)("AlterBrID")
                    drBranchMst.Item("BrType") = dsFinalXml.Tables(0).Rows(0)("BrType")
                    drBranchMst.Item("BrCatg") = dsFinalXml.Tables(0).Rows(0)("Category")
                    drBranchMst.Item("HRAOff") = dsFinalXml.Tables(0).Rows(0)("HRAOff")
                    drBranchMst.Item("HRAClkSub") = dsFinalXml.Tables(0).Rows(0)("HRAClkSub")
                    drBranchMst.Item("CCA") = dsFinalXml.Tables(0).Rows(0)("CCA")
                    drBranchMst.Item("MaxCCAOff") = dsFinalXml.Tables(0).Rows(0)("MaxCCAOff")
                    drBranchMst.Item("MaxCCAClk") = dsFinalXml.Tables(0).Rows(0)("MaxCCAClk")
                    drBranchMst.Item("MinCCAClk") = dsFinalXml.Tables(0).Rows(0)("MinCCAClk")
                    drBranchMst.Item("MaxCCASub") = dsFinalXml.Tables(0).Rows(0)("MaxCCASub")
                    drBranchMst.Item("HillAllOff") = dsFinalXml.Tables(0).Rows(0)("HillAllOff")
                    drBranchMst.Item("HillAllClkSub") = dsFinalXml.Tables(0).Rows(0)("HillAllClkSub")
                    drBranchMst.Item("MAxHillAllOff") = dsFinalXml.Tables(0).Rows(0)("MAxHillAllOff")
                    drBranchMst.Item("MaxHillAllClkSub") = dsFinalXml.Tables(0).Rows(0)("MaxHillAllClkSub")
                    drBranchMst.Item("WeDt") = dsFinalXml.Tables(0).Rows(0)("WeDt")

                    drBranchMst = Nothing
                End If
                'Check the FnFetch Branch Details results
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

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Writes the next "BranID" sequence value with an empty branch argument;
                ' FnGetAutoNum returns Nothing when no row comes back.
                dsRtn.Tables("TBLCONTROL").Rows(0)("BranchID") = FnGetAutoNum(strUnqID, "BranID", "")

                ' Description fields for the branch are fetched into the class field RetDesc.
                RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)

                StrRet(0) = "-1"


            ElseIf strOPRTN = "G" Then

            ElseIf strOPRTN = "U" Then

            ElseIf strOPRTN = "H" Then

            End If

            ' Sets the task name before serializing so the returned XML carries it to the UI.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            'Replacing the entity values with the screen variables and returning to calling function
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region
    '------------------------------------------------------------

#Region "FnDeleteFrmDB"     'Called for delete cases


    ''' <summary>
    ''' Called   during delete cases
    ''' </summary>
    ''' <param name="strXml">string containing values of screen control fields and the operation type</param>
    ''' <returns>"-1" for success,0 for failure,2 for validation erros,6xxx for process errors and the values fetched in string format</returns>

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        ' Local flag, True while the delete transaction is open; Finally rolls back only when it
        ' is still True.
        Dim tranmode As Boolean
        Try

            ' Local arrays that hide the class fields of the same names.
            Dim StrRet(2) As String
            Dim Ret(2) As String
            StrRet(0) = "-1"
            Ret(0) = "-1"
            Dim dsValid As DataSet = New DataSet
            Dim strvalid, CusApp, struserrmsg As String

            CusApp = "-1"
            StrCommitFld = "-1"

            '#Region "Populate entity variables with the datas from the screen"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            ' Keys come from the first table. The screen key joins branch and customer with "|",
            ' so branch "12" and customer "C45" give "12|C45".
            StrBrId = ds.Tables(0).Rows(0)("BrId")
            strCusId = ds.Tables(0).Rows(0)("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
            strTblName = ds.Tables(0).TableName

            ' Screen key and menu are written into TBLCONTROL before ds is parsed again from the
            ' same XML and serialized into strXml for FnDelCusMst.
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            '#End Region

            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, 4096)
            tranmode = True
            ' "-1" from the approval check means dependent records must be checked before
            ' deleting; any other value skips that check and goes straight to deleting.
            CusApp = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            If CusApp = "-1" Then
                StrRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)

                ' Any dependent record blocks the delete: each returned row becomes a validation
                ' message, and status "0" leads to rollback.
                If StrRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If StrRet(0) <> "-1" Then
                    dsValid = objTDll.FnXMLToDS(StrRet(1), "")
                    For IntVald = 0 To dsValid.Tables(0).Rows.Count - 1
                        strvalid = objTDll.FNReadResource(dsValid.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        struserrmsg = clsXMLMessage.FnAssgnMsgParam(dsValid.Tables(0).Rows(IntVald).Item("VALUE"), strvalid)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsValid.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", struserrmsg, "")
                        StrRet(0) = "0"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else

                    ' Pending records go first, then the master record. A failure on the first
                    ' step gives E001 with status "1"; a failure on the second uses the DAL's own
                    ' message.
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


                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrRet(1)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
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

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrRet(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRet(0) = "1"
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If


            ' The caller sees only "-1" or "0" in slot 0, taken from StrCommitFld, while slot 1
            ' carries whichever XML the path built.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                tranmode = False
                Ret(0) = "-1"

            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                tranmode = False
                Ret(0) = "0"

            End If

            Ret(1) = StrRet(1)
            Return Ret
        Catch
            Throw
        Finally
            ' Rolls back if an exception left the transaction open; the connection is closed in
            ' every case.
            If tranmode = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#End Region

#Region " FnRtnListItem "     'Used to populate the details in list items


    ''' <summary>
    ''' Function to populate the details in list items
    ''' </summary>
    ''' <param name="strPurpose">Type of List items to be fetched such as Country list, state list</param>
    ''' <returns>string containing the details of list items fetched from database</returns> 

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        ' Returns list rows as XML for the given purpose. Only "LCharge" gets a parameter:
        ' @P_PrdID, taken from the share account's product.
        Try

            Dim rtnList As New Collection
            Dim objPrm As New Collection

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            'Initialization of Library files
            If strPurpose = "LCharge" Then
                ' A null product or an empty table gives "Manual". If the PrdID column is missing,
                ' strPrdId keeps its earlier class value, yet the parameter is still added.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If Microsoft.VisualBasic.IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then

                            strPrdId = "Manual"

                        Else

                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")

                        End If

                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Parameter names and values are paired by position in the two collections.
                objPrm.Add("@P_PrdID")
                rtnList.Add(strPrdId)
            End If

            'Call to the FnRtnListItem  function existing  in the Composite DAL 
            'to fetch the details of list items from the database
            ObjWELNONO.FuncInitComp()

            ' The list comes from the composite source over the connection opened above and is
            ' returned as a plain XML string, not a status array.
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, rtnList, objPrm)

            Return objTDll.FnDSToXML(DsObj)

        Catch ex As Exception
            '***************************
            Throw
            '***************************
        Finally
            ' The connection opened for the list is always closed here.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region

    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        ' Handles a UI control event named by ctrlname: TXTConstCode looks up the constitution
        ' type, CBOCustomerType reapplies control visibility, and TXTPrdID validates the product
        ' and loads its share type and charges. Slot 0 of the returned array starts at "-1" and
        ' becomes "0" on a lookup failure.
        Try

            Dim StrRetLcl(2) As String
            Dim dsType, dsConst As DataSet
            dsType = New DataSet
            Dim StrConstitution As Object
            Dim strdebug As String
            ' strLclRet is the shared class array, so this preset and the later writes land in the
            ' array the caller gets back.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
            StrConstitution = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            Dim strConstitType As String
            If StrConstitution <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, StrConstitution)
                dsType = objTDll.FnXMLToDS(strLclRet(1), "")
                ' An empty lookup counts as an invalid code and leads to the V002 message built
                ' from the ConstCode caption.
                If dsType.Tables.Count = 0 OrElse dsType.Tables(0).Rows.Count = 0 Then
                    strLclRet(0) = "0"
                End If
                If strLclRet(0) = "-1" Then
                    dsType = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' Only "Individual" gives "I"; every other type gives "O", which Fntask treats
                    ' as non-individual.
                    If dsType.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strConstitType = "I"
                    Else
                        strConstitType = "O"
                    End If
                    ' Saves the type on the screen so that a later TXTPrdID event can pick "I" or
                    ' "O" without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsType.Tables(0).Rows(0).Item("ConstType")
                    ' FntaskMember rebuilds TBLOMTASK for member or non-member, then Fntask adds
                    ' the personal-detail rows; other customer types skip the rebuild.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then

                        FntaskMember(dsRtn, "Mem", "")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then

                        FntaskMember(dsRtn, "NonMem", "")

                    End If
                    Fntask(dsRtn, "", strConstitType)

                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strdebug = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strdebug, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If

            End If


            ' A customer-type change always applies the individual layout ("I"), whatever the
            ' constitution is.
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem", "")

                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem", "")

                End If
                Fntask(dsRtn, "", "I")

            End If

            ' A valid product loads its repatriation flag and short description. That description
            ' becomes TBLCONTROL.ShrType, which the approval branch of FnSetToDB reads to build
            ' the customer ID.
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then

                    dsConst = New DataSet
                    dsConst = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")

                    ' Only the table count is checked; the first row is read directly.
                    If dsConst.Tables.Count > 0 Then

                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsConst.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsConst.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConstitType = "I"
                        Else
                            strConstitType = "O"
                        End If


                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")

                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")

                        End If
                        Fntask(dsRtn, "", strConstitType)

                    End If

                    ' Slot 0 is compared with the number -1, so the status string "-1" passes this
                    ' test.
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    If strChargeID(0) = -1 Then

                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        ' ChargeId is cleared first, so the loop below replaces the previous
                        ' selection instead of appending to it.
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""
                        ' Charge IDs are joined with "|" and replace the current ChargeId, with
                        ' no separator after the last row. Rows "C1", "C2" and "C3" give
                        ' "C1|C2|C3".
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1) Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"

                Else
                    ' An invalid product gives V002 with the PrdID caption and status "0".
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strdebug = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strdebug, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If
            End If

            ' Whatever was stored in slot 1 earlier, the reply is always the dsRtn XML with all
            ' collected messages.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            FnCallFrmUIEvent = strLclRet

        Catch
            Throw
        Finally
            ' Always closes the connection opened for this event.
            objtxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    Public Function Fntask(ByVal ds As DataSet, _
          Optional ByVal strmode As String = "", _
          Optional ByVal strCons As String = "I") As DataSet

        ' Adds TBLOMTASK rows for the personal-detail controls; the flags are passed in the order
        ' enable, visible, read-only, row-hide, clear. It needs TBLOMTASK to exist already, as
        ' FntaskMember creates it, because FnTaskGroup writes into that table.
        Try
            Dim bdsValid As Boolean = False

            ' "U" and "H" both mean read-only; other modes stay editable.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' "AM" also adds rows that keep the constitution and product fields enabled, visible
            ' and read-only.
            If strmode = "AM" Then

                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)

            End If

            If strmode <> "ReadOnly" Then
                ' Editable and individual: every personal-detail control is enabled and visible.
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
                    ' Editable and not individual: the same controls are hidden, with row-hide
                    ' "y".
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

                    ' Read-only and individual: the controls stay visible but disabled and
                    ' read-only.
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
                    ' Read-only and not individual: the controls are hidden, disabled and
                    ' read-only.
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

        Catch
            Throw
        End Try
    End Function

    Public Function FntaskMember(ByVal ds As DataSet, _
         Optional ByVal strCusType As String = "", _
          Optional ByVal strmode As String = "") As DataSet

        ' Rebuilds TBLOMTASK from scratch and fills member-detail rows. Tables.Remove throws
        ' ArgumentException when the name is absent, so the incoming dataset must already hold
        ' TBLOMTASK.
        Try

            Dim bdsValid As Boolean = False

            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            Dim drtask As DataRow
            ' A blank first row is added. With IsNewDataRow set, FnTaskGroup's first call computes
            ' index 1 on this one-row table and appends, so row 0 stays empty and the real rows
            ' start at 1.
            drtask = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(drtask)
            Dim cols As DataColumnCollection
            cols = ds.Tables("TBLOMTASK").Columns
            With cols
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With


            ' "Mem" shows the member-detail controls, "NonMem" hides them, and any other value
            ' adds no rows.
            Dim strBDActn As String = ""
            If strCusType = "Mem" Then
                strBDActn = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strBDActn = "HideMemDet"
            Else
                strBDActn = ""
            End If

            ' As in Fntask, "U" and "H" both mean read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strBDActn = "ShowMemDet" Then
                ' Read-only member: the controls are visible but disabled. The repatriation and
                ' constituent fields are shown only when WhetherRepatriate is "Yes" and are hidden
                ' otherwise.
                If strmode = "ReadOnly" Then

                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)

                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)

                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)


                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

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

                    ' Editable member: the controls are enabled. The repatriation fields follow
                    ' the same "Yes" rule, and when hidden they stay enabled but have visible "n"
                    ' and row-hide "y".
                    FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)

                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)

                    FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)


                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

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

            ElseIf strBDActn = "HideMemDet" Then

                ' Non-member: every member-detail control is hidden with row-hide "y".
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

        Catch
            Throw
        End Try
    End Function

#Region " ScrXmlSchema "

    ''' <summary>
    ''' Schema used by FuncGetXMLString and handed to the DAL and business objects; it must be set
    ''' before any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String

        Get
            ScrXmlSchema = _ScrXmlSchema

        End Get

        Set(ByVal Value As String)

            _ScrXmlSchema = Value

        End Set

    End Property

#End Region

#Region " Property ScrXmlCaption "

    ''' <summary>
    ''' Caption XML used to build message parameters and passed to DAL calls that return messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String

        Get
            ScrXmlCaption = _ScrXmlCaption

        End Get

        Set(ByVal Value As String)

            _ScrXmlCaption = Value

        End Set

    End Property

#End Region

#Region "FnSeqNoGen"     'Used to fetch the seq nos from the system and assign to the particular master tables

    ''' <summary>
    ''' Function for fetching the seq no from the system for a particular screen and assigning the same
    ''' to the particular branch
    ''' </summary>
    ''' <param name="strUnqID">Unique ID value</param>
    ''' <param name="Purpose">Purpose of the sequence number such as Reciept nOs, Bankdraft nos, 
    ''' Return Cheque nos</param>
    ''' <param name="strlocation">Branch for which sequence numbers are configured</param>
    ''' <param name="strPrefx">user defined value for prefix</param>
    ''' <param name="strSuffx">user defined value for suffix</param>
    ''' <returns>The sequence number value which is assigned to the branch in form of string</returns>

    Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, _
    ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        ' When the sequence has no current value, it is initialized with fixed settings and the
        ' next value is requested with the prefix and suffix. Otherwise the next value is
        ' requested with strlocation as the third argument. Either way the "Value" column of the
        ' first returned row is the result.
        Dim StrSeqNoValue As String, Stvaluenext As String
        Dim dsSeqNoValue As DataSet
        Try
            With objseq
                StrSeqNoValue = .GetCurrentValue(strUnqID, Purpose, "")
                ' An empty current value is taken to mean the sequence has not been set up for
                ' this purpose yet.
                If StrSeqNoValue = "" Then

                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    Stvaluenext = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    dsSeqNoValue = objTDll.FnXMLToDS(Stvaluenext, "")
                    Return dsSeqNoValue.Tables(0).Rows(0).Item("Value")

                Else

                    Stvaluenext = .GetNextValue(strUnqID, Purpose, strlocation)
                    dsSeqNoValue = objTDll.FnXMLToDS(Stvaluenext, "")
                    Return dsSeqNoValue.Tables(0).Rows(0).Item("Value")

                End If

            End With
        Catch
            Throw
        End Try

    End Function

#End Region

#Region "FnTaskGroup"      

    ''' <summary>
    ''' Fills the current task row of TBLOMTASK with the control id and its enable, visible, read only, row hide,
    ''' clear and focus values
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
                Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
                Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        ' Writes one control's flags into TBLOMTASK. By default it overwrites the last row; with
        ' IsNewDataRow it targets index Count and appends a row there first. So on a three-row
        ' table the default writes row 2, while the new-row form adds and writes row 3.
        Try

            Dim intTaskCount As Integer
            intTaskCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            Dim drnew As DataRow

            If IsNewDataRow = True Then
                intTaskCount = intTaskCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intTaskCount Then
                    drnew = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(drnew)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("CTLID") = CtlID
            ' An omitted Char stays at its default, which compares equal to Nothing, so any flag
            ' not given is written as an empty string.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("CLEARCTL") = ""
            End If
            ' A focus ID of Nothing or "" is written as "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intTaskCount)("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
        End Try
    End Function
#End Region

#Region "  Private Function FnSetAutoNum"
    ''' <summary>
    ''' Private function used to call the sequence creator class for updating the already fetched seq no for a branch
    ''' </summary>
    ''' <param name="strUnqID">Unique ID value</param>
    ''' <param name="strPurpose">The seq no that is required to be updated Eg: Recepit number</param>
    ''' <param name="strBrID">Branch name for which seq no is assigned</param>
    ''' <returns>the updated value stored in the system</returns>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Takes the next sequence value, then commits it through SetNextValue. If the reply's
        ' Changed column is not "0", the value from that reply is returned instead. Nothing is
        ' returned when the first reply has no table or no rows.
        Dim strSetNextValue As String
        Dim ds, dsNextValue As DataSet
        Try
            ds = New DataSet
            dsNextValue = New DataSet
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        strSetNextValue = ds.Tables(0).Rows(0).Item("Value")
                        dsNextValue = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSetNextValue, strPurpose, "", strBrID), "")
                        ' A changed value means the sequence gave a different number from the one
                        ' first fetched, and that newer number is the one returned.
                        If dsNextValue.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strSetNextValue = dsNextValue.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strSetNextValue
                    End If
                End If
            End With
        Catch
            Throw
        Finally
        End Try


    End Function

    ''' <summary>
    ''' Private function used to fetch the already fetched seq no for a particular branch
    ''' </summary>
    ''' <param name="strUnqID">Unique ID value</param>
    ''' <param name="strPurpose">The seq no that is required to be fetched. Eg: Reciept number</param>
    ''' <param name="strBrID">Branch name for which seq no is required</param>
    ''' <returns>the seq no fetched from the system</returns>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        ' Reads the next sequence value without committing it, unlike FnSetAutoNum; Nothing is
        ' returned when the reply has no rows.
        Dim NewCusId As String
        Dim ds, dsNextValue As DataSet
        ds = New DataSet
        dsNextValue = New DataSet
        Try
            With objseq
                ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                ' Assumes the reply has at least one table and reads its first row.
                If ds.Tables(0).Rows.Count > 0 Then
                    NewCusId = ds.Tables(0).Rows(0).Item("Value")
                    Return NewCusId
                End If


            End With
        Catch
            Throw
        Finally
        End Try
    End Function

#End Region

#Region " FnAssignAddsToDS "
    ''' <summary>
    ''' used to concatenate the values of the table(here,general table) and store for updating in db.
    ''' </summary>
    ''' <param name="Purp">Type of DB to be updated</param>
    ''' <param name="KeyFldID">id onto which the values to be concatenated</param>
    ''' <param name="SubID">sub id defined for the field(for pmast it is 6 in retail banking)</param>
    ''' <param name="strAddsXml">the xml containing the table values to be updated</param>
    ''' <param name="AccessdDt">latest creation or modification date of the record</param>
    ''' <param name="AccessdBy">userid of the record</param>
    ''' <returns>concatenated string containing the values of the sub table with '-' rowdelim and '|' coldelim</returns> 
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, _
        ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, _
        ByVal AccessdBy As String, ByVal Oprtn As String) As String
        ' Stamps approval, modification and creation columns onto the ITEMDET table of one address
        ' XML fragment and returns it in attribute form. In this class it is called only from the
        ' approval branch of FnSetToDB, so Oprtn is "A" there.
        Dim dsXml As DataSet
        Dim strReturn As String
        Try
            'Populate all values into dataset.
            dsXml = New DataSet
            Dim dtXml As DataTable = New DataTable
            Dim strRetAdds(2) As String
            dsXml = objTDll.FnXMLToDS(strAddsXml, "")
            ' For NC and GC, an FnChkApprv result of "0" stamps an automatic approval; any other
            ' result leaves the row pending, with APPROVE "N" and SENDTOEDIT "Y".
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strRetAdds = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRetAdds(0) = "0" Then
                    FnAssignToDS(dsXml, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsXml, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsXml, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsXml, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsXml, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsXml, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsXml, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsXml, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsXml, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsXml, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsXml, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsXml, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsXml, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                ' For MC only the modifier and modification date are added; purpose, ID and sub-ID
                ' are not set.
                FnAssignToDS(dsXml, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsXml, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then

                ' For A the row is always approved; an FnChkApprv result of "0" also stamps "Auto"
                ' as approver and the access date.
                strRetAdds = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strRetAdds(0) = "0" Then
                    FnAssignToDS(dsXml, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsXml, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsXml, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsXml, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsXml, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsXml, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsXml, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsXml, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsXml, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsXml, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsXml, "SUBID", SubID, "ITEMDET")

            End If

            ' Creator and date are stamped for every operation, including tags that match none of
            ' the branches above.
            FnAssignToDS(dsXml, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsXml, "CRTDDT", AccessdDt, "ITEMDET")

            strReturn = objTDll.FnXMLInAttrFrmt(dsXml)
            Return strReturn

        Catch
            Throw

        End Try


    End Function

#End Region

#Region " Private Function FnAssignToDS "

    ''' <summary>
    ''' Assigns the value to the column of the given table, adding the column when it does not exist
    ''' </summary>
    ''' <param name="DSet">DataSet to which the ItmName,ItmValue has to be appended</param>
    ''' <param name="ItmName">columnname of the dataset</param>
    ''' <param name="ItmVal">value to be appended</param>
    ''' <param name="TblNumber">name of the table in the dataset</param>
    Private Function FnAssignToDS(ByRef DSet As DataSet, _
                            ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")

        ' Sets one column on the named table. A missing column is added as a string column and
        ' filled on every row. An existing column is written only on the row whose index is the
        ' class field inti. An empty value is never written, so a new column stays DBNull.
        Try

            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))

                For i As Integer = 0 To DSet.Tables(TblNumber).Rows.Count() - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString()
                Next
            Else
                If Not ItmVal = "" Then
                    ' Row index comes from the shared inti, not from a parameter, so the row
                    ' updated depends on the last loop that set that field.
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString()
                End If
            End If


        Catch
            Throw
        End Try
    End Function
#End Region

#Region " Private Function FnAssignToDSAdd "
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, _
                          ByVal ItmName As String, ByVal ItmVal As String)

        ' Adds a string column to the first table and sets it on row 0; adding a name the table
        ' already has throws DuplicateNameException.
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()

        Catch
            Throw
        End Try
    End Function
#End Region


#Region " Private Function FnAssignToDSApp "
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, _
                            ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")

        ' Finds the column by exact name comparison, adds it as a string column if it is absent,
        ' then writes the value to every row. An empty value writes nothing.
        Dim blnColFound As Boolean = False
        Dim i As Integer
        Try
            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    blnColFound = True
                    Exit For
                End If
            Next
            If Not blnColFound Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            ' Unlike FnAssignToDS, the value goes to all rows even when the column already exists.
            For i = 0 To DSet.Tables(StrTblNum).Rows.Count() - 1
                If Not strItmVal = "" Then DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString()
            Next
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region

End Class

End Namespace
