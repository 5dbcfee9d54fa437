' Drives a professional-tax screen. Each public entry point parses the incoming screen XML into
' the ColnEntVar collection and one or more DataSets, opens a connection under a per-request key,
' calls data-access routines, and answers with a string array: element 0 is a status code and
' element 1 is screen XML with appended messages. FnAssgnEvToStr has to run first in each entry
' point, because it sets the connection string, operation tag, language and connection key that
' every later call reads. Working values live in class-level fields, so they carry over between
' calls on the same instance. Fntask, FntaskMember and FnTaskGroup fill a TBLOMTASK table of
' per-control flags inside the DataSet that is later serialized back.
Option Explicit

Imports System.Data.SqlClient
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.DAL_CustInfo
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config

Namespace OM_CustInfo
    Public Class OM_ProfessionalTax

        'Declaration of connections
        Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Supplies the connection string through GetCnStr, which FnAssgnEvToStr reads on every
        ''' request.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config
        Dim objBL As New clsBL_CustomerMaster
        Dim objdraft As New DAL_Draft
        ''' <summary>
        ''' Data-access object behind the fetch, insert, update, approval, child-check and delete
        ''' calls; each of its calls takes a connection key as its first argument.
        ''' </summary>
        Dim objdal As New clsDAL_ProfessionalTax
        Dim ObjWELNONO As New clsWELNONO
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Holds connections and transactions keyed by strUnqID. The methods that have a Finally
        ''' block close the connection there, so the close runs even when an exception is rethrown.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' Sequence generator read by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; the new-record
        ''' path in FnFetchFrmDB reaches it through FnGetAutoNum.
        ''' </summary>
        Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' A second instance of the same type as objUnAuth. This one serves the queue fetch, insert
        ''' and delete calls and the approval-level check in FnAssignAddsToDS, while objUnAuth is
        ''' used only by the "U" fetch.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objadd As New DAL_Address


        'Dll parameters which need to be dynamically assigned with prefix.
        Private ColnEntVar() As Collection
        ''' <summary>
        ''' Settable through ParentMnuId, but FnSetToDB overwrites it with the evScrId value before
        ''' deciding whether to touch the queue.
        ''' </summary>
        Private _ParentMnuId As String                     'Parent Menu ID (For UnAuth and AddlRelatedTask)
        Dim strKeyID As String
        Dim strRtn(1) As String

        Private _ScrXmlSchema As String
        Private _ParentXML As String

        Dim strScrChangXML As String
        Private _ScrXmlCaption As String
        Private _ParentScrId As String  '\ Parent Screen ID (For UnAuth and AddlRelatedTask)
        Dim strCrtdBy As String '  \
        Dim StrMnuId As String ' - For Auth and UnAuth
        Dim strerrmsg1 As String ' - Error msg
        Dim SelectedItems As String
        Dim StrChrgId As String 'Set ChargeId at th time of Edit & Add
        Dim strapprove As String
        Dim strPKID As String
        Dim StrBrId As String
        Dim strchecksum As String
        Dim StrCommitFld As String
        Dim stradd As String

        Dim strCrtdDtTime As String '  \
        Dim strerrmsg As String   ' > For XML String
        Dim strlang As String  '/
        Dim strTblName As String
        Dim strOPRTN As String 'A - Prepare to Auth , D- Delete ,M - Modify  , New - C,
        ''' <summary>
        ''' Key under which objtxn keeps this request's connection and transaction; the data-access
        ''' and queue calls receive it so they work against that one connection.
        ''' </summary>
        Dim strUnqID As String
        Dim strScrMnVal As String
        Dim strMsgID As String
        Dim StrFldNm As String
        Dim StrtblNm As String
        Dim mode As String
        Dim strconn As String
        Dim strPrdId As String
        Dim StrDispFld As String
        Dim strCusId As String
        Dim StrMsgParam As String
        Dim strscreenxml As String
        Dim StrOprBrId As String
        Dim strtxnflag As String
        Dim strScrID As String

        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        ''' <summary>
        ''' Shared DataSet that FuncGetXMLString refills in most entry points. FnSetToDB,
        ''' FnFetchFrmDB and FnCallFrmUIEvent read their keys from it and serialize it into their
        ''' reply.
        ''' </summary>
        Dim dsRtn As New DataSet
        Dim dsBy As New DataSet
        ''' <summary>
        ''' Receives the first parse in FnAssgnEvToStr calls. FnDeleteFrmDB and the "M", "V" and "U"
        ''' fetch paths work on it instead of dsRtn, and the "U" path swaps in a whole new DataSet
        ''' that later calls on this instance then see.
        ''' </summary>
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
        ''' Three-slot reply array (indexes 0 to 2) shared by FnSetToDB and FnFetchFrmDB; slot 0
        ''' holds the status and slot 1 the reply XML.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String
        Dim strChargeID(2) As String
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        ''' <summary>
        ''' Replaced wholesale by arrays returned from data-access calls, so its length follows
        ''' whatever the last call returned; FnCallFrmUIEvent and the fetch paths also return it
        ''' directly to the caller.
        ''' </summary>
        Dim strLclRet(2) As String
        Dim strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        Dim inti As Integer
        Dim IntVald As Integer
        '//Screen Initializing Part
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()


            ' Parses strXml twice: first into a fresh DataSet named DETAIL through FnAssgnEvToStr
            ' so the shared fields get set, then into dsRtn, whose contents form the reply.
            ' Between those steps a connection is opened and closed again under strUnqID with no
            ' query run. Element 0 of the reply is "-1" whenever no exception escapes.
            Try
                Dim dsTmpRtn As New DataSet
                Dim strTmpRtn(2) As String

                dsTmpRtn.DataSetName = "DETAIL"


                ' Must precede the connection call, because strUnqID and strconn are only assigned
                ' inside FnAssgnEvToStr.
                FnAssgnEvToStr(strXml, ColnEntVar, dsTmpRtn)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncCloseConnection(strUnqID)
                strTmpRtn(0) = "-1"
                strTmpRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return strTmpRtn
            Catch ex As Exception
                Throw
            End Try

        End Function

        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property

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

        '//** Function Gets and assigns the screen events to respective string variables.
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

            ' Parses the XML into ColnEntVar and the given DataSet, then copies the standard event
            ' values out of ColnEntVar into fields: connection string, menu, user, timestamp,
            ' language, operation tag, branch and screen ID. Every public entry point calls it
            ' first, and later steps rely on those fields being current for this request.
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
                ' The key joins user ID, menu ID and event timestamp. For user "usr1", menu "MNU9"
                ' and time "10 15 30", the result after the Replace below is "usr1MNU9101530". Two
                ' requests with identical user, menu and timestamp get the same key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                ' Replace removes every space, not only leading or trailing ones.
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try

        End Function

        '//*** Saving into Database
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()


            ' Saves the screen in one transaction. It reads branch, employee and tax IDs from
            ' TBLCONTROL row 0, opens a connection, begins a transaction and then branches on
            ' strOPRTN: "NC" and "GC" may queue the screen and then insert, "MC" updates, and "A"
            ' removes the queue entry and approves. In these three branches slot 0 of the reply is
            ' "-1" when committed and "0" when rolled back; for any other tag no data-access call
            ' runs.
            Try

                Dim dsObj As New DataSet
                Dim dsObjRel As New DataSet
                Dim strExistAddrXML As String
                Dim strExistDepXML As String
                Dim strExistAddrNomneeXML As String
                Dim strScrXml As String
                Dim strApproveXml As String
                Dim strSelChkLstItems As String
                Dim SelectedItems As String
                Dim ds1 As New DataSet
                Dim dstemp As New DataSet
                Dim strCusId As String
                Dim strConstCode As String
                Dim strConstType As String
                Dim strEmpNo As String
                Dim strPrdId As String
                Dim strBusinessDt As String
                Dim strUsrId As String
                Dim strProfTaxID As String
                Dim strStatus As String = "0"

                ' Reset on each call because the field persists between calls; only a failed queue
                ' insert in the "NC"/"GC" branch sets it to "0".
                StrCommitFld = "-1"
                ' Both parses read the same XML. ds is what gets serialized into the queue, while
                ' dsRtn supplies the keys and the XML sent to the insert, update and approval
                ' calls.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' TBLCONTROL row 0 must carry BranchId, EmpNo, DEmpNo and ProfTaxID, and the "A"
                ' branch also needs TBLCONTROLDEF. A missing table or column throws, and the
                ' Finally block still closes the connection.
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId")
                strEmpNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strTblName = dsRtn.Tables(0).TableName
                ' The transaction begins before the tag is examined, so every branch below makes
                ' its data-access calls after it under strUnqID.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID)

                ' Replaces any value set through the ParentMnuId property; an empty screen ID
                ' skips the queue steps entirely.
                _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

                strPrdId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")


                strBusinessDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' Queue key of the form EmpNo|DEmpNo. For EmpNo "E10" and DEmpNo "E11" it is
                ' "E10|E11", and the same value is used for both the fetch and the insert.
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("DEmpNo")
                strUsrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strProfTaxID = dsRtn.Tables("TBLCONTROL").Rows(0).Item("ProfTaxID")

                ' Fixed to "1" for the queue calls, overriding the evBrId value FnAssgnEvToStr
                ' stored.
                StrOprBrId = "1"
                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    ' The XML placed in the queue comes from ds, the first parse, not from dsRtn.
                    strXml = objTDll.FnDSToXML(ds)
                    If _ParentMnuId <> "" Then
                        Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        ' The insert is attempted only when the fetch reports "0". Any other fetch
                        ' status skips it and leaves StrCommitFld at "-1", so the save can still
                        ' commit.
                        If Ret(0) = "0" Then
                            Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strPrdId, strUsrId, strBusinessDt, strXml)
                            ' Any insert status other than "-1" forces the rollback branch below,
                            ' even if the tax insert itself succeeds.
                            If Ret(0) <> "-1" Then StrCommitFld = "0"
                        End If
                    End If


                    strScrXml = objTDll.FnDSToXML(dsRtn)

                    ' The same P006 message is appended whether the insert commits or rolls back.
                    ' Only StrRet(0) ("-1" committed, "0" rolled back, also when the queue insert
                    ' failed) tells the caller which happened.
                    strLclRet = objdal.FnInsProfTax(strUnqID, strEmpNo, strScrXml)
                    ' Commit needs both the tax insert and the queue step to report success; for
                    ' example, insert "-1" with StrCommitFld "0" rolls back and returns "0".
                    If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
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

                ElseIf strOPRTN = "MC" Then
                    ' The update path looks at neither the queue nor StrCommitFld.
                    ' FuncUpdProfTax's status alone decides commit or rollback, and the P001
                    ' message is appended either way.
                    strScrXml = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objdal.FuncUpdProfTax(strUnqID, strEmpNo, strProfTaxID, strScrXml)

                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)

                    End If
                ElseIf strOPRTN = "A" Then
                    ' The pending queue entry named by HDU_PK_ID is deleted before the approval
                    ' call, on the same strUnqID connection.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' Its status is not checked; only FnAppIncTax's result below decides between
                    ' commit and rollback.
                    objdal.FnDelAuthRec(strUnqID, strPKID)
                    Dim strXmlAppr As String
                    strXmlAppr = objTDll.FnDSToXML(dsRtn)

                    strLclRet = objdal.FnAppIncTax(strUnqID, strEmpNo, strXmlAppr)
                    ' Success appends P003 as a PROCESS message and commits; failure appends E014
                    ' as an ERROR message and rolls back.
                    If strLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E014", "ERROR", objTDll.FNReadResource("E014", strlang, "MSG"), "")
                        StrRet(0) = "0"
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                End If
                ' Reached by the "MC" and "A" branches and by any unmatched tag; "NC" and "GC"
                ' have already returned.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet

            Catch Ex As Exception
                Throw
            Finally

                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' Runs on every exit, including the early Return and a rethrown exception.
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Checks child approval for the share account in ds. The branch comes from CUS_tCusMst row
        ''' 0, product and account from CUS_tShrAcctMst row 0, and the business date from
        ''' ColnEntVar. Results go back through the ByRef strLclRet: when the check reports "0",
        ''' each ERRORNO/VALUE row becomes an ERROR message, slot 0 is set to "0" and slot 1 gets
        ''' the accumulated text.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try
                Dim StrChkChildApprvRet(2) As String
                Dim StrBODt As String
                Dim StrCusId As String
                Dim IntCnt, Cntr As Integer
                Dim StrMsgParam As String

                StrBODt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                ' StrBrId and strPrdId are class fields, so this call replaces the values other
                ' methods left in them.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                StrCusId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
                StrChkChildApprvRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrCusId, StrBODt)

                ' When the caller passes slot 0 as "0", its slot 1 text becomes the starting
                ' message and the new errors are appended after it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If

                Dim dsTmpChkChildApprv As New DataSet

                If StrChkChildApprvRet(0) = "0" Then
                    dsTmpChkChildApprv = objTDll.FnXMLToDS(StrChkChildApprvRet(1))
                    ' Zero rows give IntCnt -1, so the loop body does not run and strLclRet stays
                    ' as passed.
                    IntCnt = dsTmpChkChildApprv.Tables(0).Rows.Count - 1
                    For Cntr = 0 To IntCnt

                        strLclRet(0) = StrChkChildApprvRet(0)
                        ' Each row's ERRORNO is looked up in the resources for strlang, and its
                        ' VALUE is substituted into that text before appending.
                        strerrmsg1 = objTDll.FNReadResource(dsTmpChkChildApprv.Tables(0).Rows(Cntr).Item("ERRORNO"), strlang, "MSG")
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(dsTmpChkChildApprv.Tables(0).Rows(Cntr).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsTmpChkChildApprv.Tables(0).Rows(Cntr).Item("ERRORNO"), "ERROR", StrMsgParam, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If

            Catch ex As Exception
                Throw
            End Try

        End Function


        '//*** Fetching the record from database
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()


            Dim dsObjVals As DataSet
            Dim dsRowUpdxml As DataTable
            Dim dsRowShradd As DataTable
            Dim dsdata As DataTable

            Dim strConstCode As String
            Dim strExistAddrXML As String
            Dim strExistDepXML As String
            Dim strExistAddrNomneeXML As String
            Dim strExistRelatedOfficers As String
            Dim ScrXml As String
            Dim strApproveXml As String


            Dim dsRtns As DataSet
            Dim dsRtnsadd As DataSet
            Dim strAddRefKeyId As String
            Dim strAppMode As String
            Dim strHelpXML As String
            Dim strProfTax As String
            ' Loads data for the screen according to strOPRTN, after parsing into ds and dsRtn and
            ' opening a connection without a transaction. "M" and "V" read the saved record into
            ' ds, "U" rebuilds ds from a queue entry, "N" puts a new tax ID into dsRtn, and "G"
            ' and "H" do nothing. The read paths return "1" with V017 when the lookup reports "0"
            ' and "-1" otherwise; the other paths return "-1" with dsRtn serialized.
            Try

                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' These reads run for every tag, so TBLCONTROL needs BranchId, EmpNo and
                ' ProfTaxID, and TBLCONTROLDEF needs HDU_PK_ID, even for the "N" path.
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId")
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Built here as BranchId|EmpNo, e.g. "B01|E10", which differs from the
                ' EmpNo|DEmpNo form FnSetToDB uses for the queue.
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")

                strProfTax = dsRtn.Tables("TBLCONTROL").Rows(0).Item("ProfTaxID")


                'This function is used to create a connection
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If strOPRTN = "M" Or strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' EmpNo is passed as the customer ID, together with the ProfTaxID from the
                    ' screen.
                    strLclRet = objdal.FnFetchprofTax(strUnqID, strCusId, strProfTax)
                    If strLclRet(0) = "-1" Then
                        Dim Rtn As New DataSet()
                        Dim dsRdonly As New DataSet()
                        Dim RowCont As DataRow
                        Dim dsTmpRowCont As New DataSet
                        ' The first row of the first table in the result supplies the values. Each
                        ' named column must exist both there and in ds's TBLControl table, or the
                        ' assignment throws.
                        dsTmpRowCont = objTDll.FnXMLToDS(strLclRet(1))
                        ' DataTableCollection matches "TBLControl" to a TBLCONTROL table without
                        ' regard to case when only one such table exists; the row edited belongs
                        ' to ds, not dsRtn.
                        RowCont = ds.Tables("TBLControl").Rows(0)

                        RowCont.Item("BranchID") = dsTmpRowCont.Tables(0).Rows(0).Item("BranchID")
                        RowCont.Item("ProfTaxID") = dsTmpRowCont.Tables(0).Rows(0).Item("ProfTaxID")
                        RowCont.Item("FromDt") = dsTmpRowCont.Tables(0).Rows(0).Item("FromDt")
                        RowCont.Item("ToDt") = dsTmpRowCont.Tables(0).Rows(0).Item("ToDt")
                        RowCont.Item("TaxAmount") = dsTmpRowCont.Tables(0).Rows(0).Item("TaxAmount")
                        RowCont.Item("PayMode") = dsTmpRowCont.Tables(0).Rows(0).Item("PayMode")
                        RowCont.Item("NoOfInstal") = dsTmpRowCont.Tables(0).Rows(0).Item("NoOfInstal")
                        RowCont.Item("InstalAmount") = dsTmpRowCont.Tables(0).Rows(0).Item("InstalAmount")


                        ' Only drops the local reference; the edited row stays in ds and is
                        ' serialized below.
                        RowCont = Nothing

                    End If
                    dsRtns = New DataSet
                    ' Only a "0" status maps to "1". Any other status, including "-1" or an
                    ' unexpected value such as "2", returns "-1" with ds serialized.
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

                    Dim strscreenidtest As String = "ProfID"
                    ' The new ID is the literal prefix plus the next sequence value; a value of
                    ' "25" gives "ProfID25". FnGetAutoNum only calls GetNextValue, while
                    ' FnSetAutoNum also calls SetNextValue.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ProfTaxID") = strscreenidtest + FnGetAutoNum(strUnqID, "ProfID", "")
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "G" Then

                ElseIf strOPRTN = "U" Then
                    Dim strRtnstest As New DataSet
                    Dim dsUACOCon As DataSet
                    ' The key is read from ds, the first parse, and sent to the queue lookup.
                    strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                    If strRtn(0) = "-1" Then


                        ' The first row and column of the queue result hold another XML string:
                        ' the screen DataSet that FnSetToDB serialized from ds.
                        dsUACOCon = objTDll.FnXMLToDS(strRtn(1))

                        ds = New DataSet
                        ' ds is replaced with the queued DataSet. Because ds is a class field,
                        ' later calls on this instance work on this copy until it is parsed over
                        ' again.
                        ds = objTDll.FnXMLToDS(dsUACOCon.Tables(0).Rows(0).Item(0))
                        ' Restores the key the caller sent, so the reply names the same queue
                        ' entry that was looked up.
                        ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strKeyID
                        Dim Rowncontrol1 As DataRow
                        Rowncontrol1 = ds.Tables("TBLCONTROL").Rows(0)
                        ' Values come from the first table of the queued DataSet into TBLCONTROL
                        ' row 0; each listed column must exist in both tables.
                        Rowncontrol1.Item("DEmpNo") = ds.Tables(0).Rows(0).Item("DEmpNo")
                        Rowncontrol1.Item("EmpNo") = ds.Tables(0).Rows(0).Item("EmpNo")
                        Rowncontrol1.Item("BranchID") = ds.Tables(0).Rows(0).Item("BranchID")
                        Rowncontrol1.Item("StDt") = ds.Tables(0).Rows(0).Item("StDt")
                        Rowncontrol1.Item("EndDt") = ds.Tables(0).Rows(0).Item("EndDt")
                        Rowncontrol1.Item("MonDed") = ds.Tables(0).Rows(0).Item("MonDed")
                        Rowncontrol1.Item("Balance") = ds.Tables(0).Rows(0).Item("Balance")
                        Rowncontrol1.Item("CurrnInst") = ds.Tables(0).Rows(0).Item("CurrnInst")
                        Rowncontrol1.Item("TotInst") = ds.Tables(0).Rows(0).Item("TotInst")

                        Rowncontrol1 = Nothing

                        Dim RowcontHDU As DataRow
                        RowcontHDU = ds.Tables("TBLCONTROLDEF").Rows(0)
                        RowcontHDU.Item("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        RowcontHDU = Nothing

                    End If

                    ' Mirrors the "M"/"V" mapping: any queue status other than "-1" returns "1"
                    ' with V017.
                    If strRtn(0) <> "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet

                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    End If
                ElseIf strOPRTN = "H" Then

                End If

                ' Only the "N", "G" and "H" tags and unmatched tags reach this point, since the
                ' other paths have already returned; for them the reply XML carries evTaskName
                ' ChkLstBoxLoad.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")


                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                ' StrRet(0) is "-1" for the "N", "G" and "H" paths.
                Return StrRet
            Catch Ex As Exception
                Throw
            Finally
                ' Closes the connection on every exit, including the early Returns.
                objtxn.FuncCloseConnection(strUnqID)

            End Try


        End Function

        ''' <summary>
        ''' Deletes the customer record in one transaction. Keys come from the first table of ds
        ''' (BrId, CusID). When FnCusMstAppChk reports "-1", a child-record check runs first and
        ''' blocks the delete on any hit; otherwise the queue records and then the master record are
        ''' deleted directly. Any step not reporting "-1" sets StrCommitFld to "0", which rolls
        ''' back; slot 0 of the reply is "-1" for commit and "0" for rollback.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            ' Local array that hides the class-level StrRet inside this method.
            Dim StrRet(2) As String
            Dim dsTmpChkChildExist As DataSet
            Dim strExistAddrXML As String
            Dim strExistDepXML As String
            Dim strExistAddrNomneeXML As String
            Dim strExistRelatedOfficers As String
            Dim MnuId As String
            Dim strApp As String
            Dim strRtnAdd(2) As String
            Dim IntCnt As Integer
            Dim StrMsgParam As String

            Dim AcceptTranMod As Boolean


            Try
                StrRet(0) = "-1"
                strRtnAdd(0) = "-1"
                dsTmpChkChildExist = New DataSet
                strApp = "-1"
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                ' Table 0 is whichever table comes first in the parsed XML and must hold BrId and
                ' CusID. TBLCONTROL needs ScrMVal and MnuID columns, and TBLCONTROLDEF is also
                ' read.
                StrBrId = ds.Tables(0).Rows(0).Item("BrId")
                strCusId = ds.Tables(0).Rows(0).Item("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Queue key BrId|CusID, e.g. "B01|C77", which FnDelUnAuthRecs uses to find the
                ' entries to remove.
                strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
                strTblName = ds.Tables(0).TableName

                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId

                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ' The serialized ds is what FnDelCusMst receives as its XML argument.
                strXml = objTDll.FnDSToXML(ds)


                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID)
                ' Stays True until the commit or rollback below, so an exception in between makes
                ' the Finally block roll back.
                AcceptTranMod = True
                strApp = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
                ' Only "-1" routes through the child-record check; any other value goes straight
                ' to the queue and master deletes in the Else branch.
                If strApp = "-1" Then
                    StrRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)

                    ' Any child hit blocks the delete: the commit flag drops to "0" and one
                    ' VALIDATION message per returned row is appended.
                    If Not (StrRet(0) = "-1") Then StrCommitFld = "0"
                    If Not (StrRet(0) = "-1") Then
                        Dim strerrmsg1 As String
                        dsTmpChkChildExist = objTDll.FnXMLToDS(StrRet(1))
                        Dim intCntTmpChkExist As Integer
                        ' With zero rows the loop appends nothing, but StrCommitFld is already
                        ' "0", so the transaction still rolls back.
                        intCntTmpChkExist = dsTmpChkChildExist.Tables(0).Rows.Count - 1

                        For IntVald = 0 To intCntTmpChkExist

                            strerrmsg1 = objTDll.FNReadResource(dsTmpChkChildExist.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(dsTmpChkChildExist.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsTmpChkChildExist.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", StrMsgParam, "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Next
                    Else

                        ' Queue entries are removed before the master record; a failure here skips
                        ' the master delete.
                        StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If Not (StrRet(0) = "-1") Then StrCommitFld = "0"
                        If StrRet(0) = "-1" Then
                            StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                            If Not (StrRet(0) = "-1") Then StrCommitFld = "0"
                            If StrRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                StrRet(0) = "-1"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                            Else
                                ' A failed master delete replaces strerrmsg with the returned
                                ' text, so any earlier appended messages are dropped from the
                                ' reply.
                                strerrmsg = StrRet(1)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            ' The "1" stays internal: strRtnAdd(0) becomes "0" because
                            ' StrCommitFld is already "0".
                            StrRet(0) = "1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    ' Same sequence as the branch above, without the child-record check.
                    StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If Not (StrRet(0) = "-1") Then StrCommitFld = "0"
                    If StrRet(0) = "-1" Then

                        StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                        If Not (StrRet(0) = "-1") Then StrCommitFld = "0"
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


                ' One decision covers every branch: a single failing step anywhere above rolls
                ' back the transaction begun earlier.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    AcceptTranMod = False
                    strRtnAdd(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    AcceptTranMod = False
                    strRtnAdd(0) = "0"
                End If

                ' Slot 1 is the last XML built above, so the caller gets the messages together
                ' with the commit result in slot 0.
                strRtnAdd(1) = StrRet(1)
                Return strRtnAdd
            Catch ex As Exception
                Throw
            Finally
                ' Rolls back only when an exception left the transaction open, then always closes.
                If AcceptTranMod = True Then objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            Try
                Dim ColnLst As New Collection
                Dim ColnVal As New Collection
                Dim strSelChkLstItems As String

                Dim dsLst As New DataSet

                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)

                If strPurpose = "LCharge" Then
                    ' CUS_tShrAcctMst must exist in ds; only the column is checked.
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                            End If


                        End If
                    Else

                        strPrdId = "Manual"
                    End If

                    ' Names and values go into two collections at matching positions, so they must
                    ' be added in the same order.
                    ColnLst.Add("@P_PrdID")
                    ColnVal.Add(strPrdId)


                End If

                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnVal, ColnLst)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)
                Return FnRtnListItem
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try


        End Function

        ''' <summary>
        ''' Reacts to a change in one screen control. TXTConstCode looks up the constitution and
        ''' lays out the controls again, CBOCustomerType lays them out for the member type, and
        ''' TXTPrdID validates the product, copies share-type fields and rebuilds the charge list. A
        ''' failed lookup sets slot 0 to "0" with a V002 message naming the field; slot 1 always
        ''' ends as dsRtn serialized with the accumulated messages.
        ''' </summary>
        Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim strXmlRtn(2) As String
                Dim dsShare As DataSet
                Dim dsCons As New DataSet
                Dim strConstype As String
                Dim strMsg As String
                Dim strMsgId As String
                Dim strCustype As String

                ' Slot 0 starts as "-1"; the branches below change it only on a failed lookup.
                strLclRet(0) = "-1"

                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' Read for every control, so dsRtn must have CUS_tCusMst with BrID, CusID and
                ' ConstCode, and CUS_tShrAcctMst with PrdID, even when the event concerns neither.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")

                Dim ConstCode As Object
                ConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Compared late-bound as an Object. The constitution lookup runs only for a
                ' non-empty code and only when the control is TXTConstCode.
                If ConstCode <> "" Then

                    If ctrlname = "TXTConstCode" Then
                        strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, ConstCode)
                        ' An empty result string counts as not found.
                        If strLclRet(1) = "" Then strLclRet(0) = "0"

                        If strLclRet(0) = "-1" Then
                            dsCons = objTDll.FnXMLToDS(strLclRet(1))

                            ' "Individual" maps to "I" and any other type to "O"; Fntask lays out
                            ' the individual fields for "I" and hides them for anything else.
                            If dsCons.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                                strConstype = "I"
                            Else
                                strConstype = "O"
                            End If
                            ' The full type text is kept in ConstypeHdn, so the TXTPrdID branch
                            ' can derive the same "I"/"O" flag later without a second lookup.
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsCons.Tables(0).Rows(0).Item("ConstType")


                            ' FntaskMember recreates TBLOMTASK before Fntask appends to it. For a
                            ' CustomerType other than Member or Non Member the table is not
                            ' recreated, and Fntask appends to the one already in dsRtn.
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                            Fntask(dsRtn, , strConstype)
                        Else

                            StrtblNm = "CUS_tCusMst"
                            StrFldNm = "ConstCode"
                            ' The field's caption from _ScrXmlCaption is substituted into the V002
                            ' text, so the message names the control the user sees.
                            StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                            strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                            strMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg, "")
                            strLclRet(1) = strerrmsg
                            strLclRet(0) = "0"


                        End If

                    End If

                End If


                ' Passes "I" regardless of the stored constitution type.
                If ctrlname = "CBOCustomerType" Then

                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If


                    Fntask(dsRtn, , "I")
                End If

                If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                    ' strLclRet becomes the validity result, so its slot 0 decides the branch
                    ' below.
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                    If strLclRet(0) = "-1" Then
                        dsShare = New DataSet
                        dsShare = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")))
                        ' Share-type fields are updated only when the lookup returned a table; the
                        ' charge lookup below runs either way.
                        If dsShare.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsShare.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsShare.Tables(0).Rows(0).Item("PrdShrtDesc")

                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                strConstype = "I"
                            Else
                                strConstype = "O"
                            End If

                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem")
                            End If

                            Fntask(dsRtn, , strConstype)

                        End If
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        ' Slot 0 is a string compared with the number -1; with late binding, a
                        ' "-1" string matches.
                        If strChargeID(0) = -1 Then
                            Dim row As DataRow
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                            ' Cleared first, so the += concatenation starts from an empty string
                            ' rather than the old value.
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                            ' Charge IDs are joined with "|" with no trailing separator, e.g. rows
                            ' C1, C2, C3 give "C1|C2|C3". The result replaces whatever the
                            ' first CUS_tAcctCharges row already holds.
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1

                                ' With zero charge rows the loop does not run and ChargeId stays
                                ' empty.
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    row = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    row("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                                Else
                                    row = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    row("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                                End If

                            Next
                        End If
                        ' Resets the status to success once the product has passed validation,
                        ' whatever the charge lookup returned.
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If
                End If


                ' Overwrites the bare message text that the failure branches stored in slot 1; the
                ' messages still reach the caller inside this XML.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return strLclRet


            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try

        End Function
        ''' <summary>
        ''' Appends one TBLOMTASK row per control through FnTaskGroup, with flags in the order
        ''' enable, visible, read-only, row-hide, clear. The layout depends on two choices:
        ''' read-only mode ("U" and "H" both map to it) and whether strCons is "I". For example,
        ''' strmode "" with strCons "O" gives each of the 17 listed controls enable "n", visible "n"
        ''' and row-hide "y". TBLOMTASK must already exist; FntaskMember creates it.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet

            Try
                Dim AcceptTranMod As Boolean
                AcceptTranMod = False

                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"
                ' "AM" first adds the two key fields as read-only rows and then still takes the
                ' editable layout, since it is not mapped to ReadOnly.
                If strmode = "AM" Then

                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)

                End If
                If strmode <> "ReadOnly" Then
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
                    ' In read-only mode the individual fields stay visible but read-only, while
                    ' other constitutions keep them hidden.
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

        'Enable Group of controls

        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

            ' Recreates TBLOMTASK with seven string columns and one blank row, then appends rows
            ' for member-related controls. Remove throws if the DataSet has no TBLOMTASK yet, so
            ' the incoming data must contain one. "Mem" shows the member fields (read-only in
            ' "U"/"H" mode), "NonMem" hides them, and any other type leaves only the blank row.
            Try

                Dim AcceptTranMod As Boolean
                AcceptTranMod = False
                Dim dtOMTask As DataColumnCollection
                Dim DRow As DataRow
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' This blank row stays first. The next FnTaskGroup call with IsNewDataRow True
                ' computes Rowid 0 + 1 = 1 and appends, so control rows start at index 1.
                DRow = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(DRow)
                dtOMTask = ds.Tables("TBLOMTASK").Columns

                With dtOMTask
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                Dim strProd As String
                strProd = ""
                If strCusType = "Mem" Then

                    strProd = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then

                    strProd = "HideMemDet"

                Else

                    strProd = ""
                End If

                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"

                If strProd = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                        ' A WhetherRepatriate value of "Yes" shows the landing and leaving fields;
                        ' any other value gives them row-hide "y". CUS_tShrAcctMst row 0 must
                        ' exist.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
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

                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)

                        Else
                            ' Hidden fields keep enable "y" here but are made invisible with
                            ' row-hide "y".
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)

                        End If
                    End If

                ElseIf strProd = "HideMemDet" Then

                    ' Ignores strmode; every listed control is hidden with row-hide "y".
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

        ''' <summary>
        ''' Schema passed to every FuncGetXMLString call and copied into objBL by the fetch paths;
        ''' set it before calling any entry point.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Caption source for FnReadCaption, which supplies the field name in V002 messages.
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
        ''' Returns the next value for Purpose from the sequence generator, taken from the Value
        ''' column of the first row of the first table in the returned XML. When GetCurrentValue
        ''' returns an empty string, the sequence is initialized first and the prefix and suffix are
        ''' passed. Otherwise strlocation is passed as the third argument, and strPrefx and strSuffx
        ''' are not used.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim dsSeq1 As DataSet
                Dim strStartVal As String
                Dim strNxtVal As String

                With objseq
                    strStartVal = .GetCurrentValue(strUnqID, Purpose, "")
                    If strStartVal = "" Then
                        ' Runs only when no current value exists, that is, on the first use of a
                        ' purpose.
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strNxtVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                        dsSeq1 = objTDll.FnXMLToDS(strNxtVal)
                        Return dsSeq1.Tables(0).Rows(0).Item("Value")
                    Else
                        strNxtVal = .GetNextValue(strUnqID, Purpose, strlocation)
                        dsSeq1 = objTDll.FnXMLToDS(strNxtVal)
                        Return dsSeq1.Tables(0).Rows(0).Item("Value")

                    End If

                End With

            Catch Ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow False it overwrites the
        ''' last row, and an empty table then gives Rowid -1 and throws. With True, Rowid becomes
        ''' the row count, so a new row is always appended. An omitted flag is the Char default
        ''' Chr(0) and is stored as ""; for example, FnTaskGroup(ds, "X", "y", "n") stores ENABLE
        ''' "y", VISIBLE "n" and "" in the rest.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
            Optional ByVal yRnEnable As Char = Nothing, _
            Optional ByVal yRnVisible As Char = Nothing, _
            Optional ByVal yRnReadOnly As Char = Nothing, _
            Optional ByVal yRnRowHide As Char = Nothing, _
            Optional ByVal yRnClearCtl As Char = Nothing, _
            Optional ByVal FocusToCtlID As String = Nothing, _
            Optional ByVal IsNewDataRow As Boolean = False)


            Try
                Dim Rowid As Integer
                Rowid = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    Rowid += 1
                    ' After the increment Rowid equals Rows.Count, so this test always holds.
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= Rowid Then
                        Dim DRow As DataRow
                        DRow = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(DRow)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("CTLID") = CtlID
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("CLEARCTL") = ""
                End If
                ' A String compared with Nothing also matches "", so an empty focus target is
                ' stored as "" as well.
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(Rowid).Item("FOCUSTOCTRL") = ""
                End If


            Catch Ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Gets the next value for the purpose and branch, then calls SetNextValue with it; when
        ''' that reply's Changed column is not "0", the Value from that reply is returned instead.
        ''' If the first reply has no table or no row, nothing is assigned and the function returns
        ''' Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsTemp As New DataSet
                Dim dsVal As New DataSet
                Dim strVal As String
                With objseq
                    dsTemp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsTemp.Tables.Count > 0 Then
                        If dsTemp.Tables(0).Rows.Count > 0 Then
                            strVal = dsTemp.Tables(0).Rows(0).Item("Value")
                            dsVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strVal, strPurpose, "", strBrID))
                            ' "0" keeps the value from GetNextValue; anything else takes the value
                            ' SetNextValue reports.
                            If dsVal.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strVal = dsVal.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strVal
                        End If
                    End If
                End With
            Catch Ex As Exception
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Returns the Value column of the first row. Zero rows return Nothing, and a reply with no
        ''' tables throws at Tables(0). Unlike FnSetAutoNum, it never calls SetNextValue.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsTemp As New DataSet
                Dim dsVal As New DataSet
                Dim strVal As String
                With objseq
                    dsTemp = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsTemp.Tables(0).Rows.Count > 0 Then
                        strVal = dsTemp.Tables(0).Rows(0).Item("Value")
                        Return strVal
                    End If
                End With
            Catch Ex As Exception
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Adds audit and approval columns to the ITEMDET table of strAddsXml and returns it in
        ''' attribute format. "NC"/"GC" and "A" ask FnChkApprv for the approval level of StrMnuId:
        ''' "0" fills in automatic approval; otherwise "NC"/"GC" mark the item for editing and "A"
        ''' marks it approved without an approver name. "MC" records only the modifier, and every
        ''' operation ends with CRTDBY and CRTDDT.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                        ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim dsMainXml As New DataSet
                Dim i As Integer
                Dim strMainXml As String
                Dim dt As New DataTable
                Dim strAuthLvl(2) As String
                dsMainXml = objTDll.FnXMLToDS(strAddsXml)

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ' Uses the class-level strUnqID, so FnAssgnEvToStr must have run on this
                    ' instance first.
                    strAuthLvl = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strAuthLvl(0) = "0" Then
                        FnAssignToDS(dsMainXml, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsMainXml, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsMainXml, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsMainXml, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsMainXml, "SENDTOEDIT", "N", "ITEMDET")
                    Else

                        ' Empty values still create the column, but FnAssignToDS skips empty
                        ' values, so these cells are left DBNull rather than "".
                        FnAssignToDS(dsMainXml, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsMainXml, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsMainXml, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsMainXml, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsMainXml, "SENDTOEDIT", "Y", "ITEMDET")

                    End If
                    FnAssignToDS(dsMainXml, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsMainXml, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsMainXml, "SUBID", SubID, "ITEMDET")

                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsMainXml, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsMainXml, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    strAuthLvl = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strAuthLvl(0) = "0" Then
                        FnAssignToDS(dsMainXml, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsMainXml, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsMainXml, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsMainXml, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsMainXml, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsMainXml, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsMainXml, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsMainXml, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsMainXml, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsMainXml, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsMainXml, "SUBID", SubID, "ITEMDET")

                End If

                FnAssignToDS(dsMainXml, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsMainXml, "CRTDDT", AccessdDt, "ITEMDET")
                strMainXml = objTDll.FnXMLInAttrFrmt(dsMainXml)
                Return strMainXml
            Catch Ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' TblNumber is a String, so the table is chosen by name; callers here pass "ITEMDET". A
        ''' new column receives the value in every row, while an existing column is set only in row
        ''' 0. For three rows, adding APPROVE "Y" fills all three, but a second call with "N"
        ''' changes only row 0. Empty values are never written.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, _
                                  Optional ByVal TblNumber As String = "0")
            Try
                Dim i As Integer
                If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then
                            DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString()
                        End If
                    Next
                Else
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(0).Item(ItmName) = ItmVal.ToString()
                    End If
                End If
            Catch Ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds the column to table 0 and sets row 0 only. DataColumnCollection.Add throws
        ''' DuplicateNameException if the column already exists, and an empty table throws on
        ''' Rows(0).
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
            Catch Ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Works like FnAssignToDS, except that an existing column is also written in every row.
        ''' The name match is a plain string comparison on ColumnName, and empty values are skipped.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim Itmcount As Boolean = False
            Try
                Dim i As Integer
                For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                        Itmcount = True
                        Exit For
                    End If
                Next
                If Itmcount = False Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If
                For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If strItmVal <> "" Then
                        DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString()
                    End If
                Next

            Catch Ex As Exception
                Throw
            Finally
            End Try
        End Function

    End Class
End Namespace
