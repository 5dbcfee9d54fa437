' Backs a loan-master screen. Each request arrives as screen XML and is parsed into shared dataset
' fields and the ColnEntVar entity collection. Most handlers answer with a string array holding a
' status in slot 0 and the rebuilt XML, with its accumulated messages, in slot 1. Handlers that
' take request XML start with FnAssgnEvToStr, which sets the connection string, user, menu,
' operation tag and the strUnqID key; objtxn uses that key for the connection and transaction that
' every DAL call in the request shares. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB branch on the
' operation tag. FnCallFrmUIEvent reacts to control changes and, through FntaskMember, Fntask and
' FnTaskGroup, fills a TBLOMTASK table that lists which controls to enable, show, lock, hide or
' clear.
Imports WELNONOFRW

Namespace OM_CustInfo
Public Class OM_LoanMaster
#Region "Object Declaration Section"

    ''' <summary>
    ''' objUnAuth and objuna (declared below) are separate instances of the same unauthorised-queue
    ''' class. FnFetchFrmDB reads the queue through objUnAuth, while FnSetToDB and FnDeleteFrmDB
    ''' insert, reject and delete through objuna.
    ''' </summary>
    Dim objUnAuth As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBbkConfig As New FRW.CBS_Config.CBS_Config
    Dim objBL As New BL_CustInfo.clsBL_LoanMaster
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    Dim objdal As New DAL_CustInfo.clsDAL_LoanMaster

    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connections and transactions are looked up by the key passed to each call.
    ''' FuncCreateConnection, FuncBeginTransaction, commit or rollback, and FuncCloseConnection must
    ''' all receive the same strUnqID within one request.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; the N fetch path draws
    ''' new loan ids from it.
    ''' </summary>
    Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Writes the customer's address rows during approval in FnSetToDB.
    ''' </summary>
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Entity-variable collection filled by objXMLMsg.FuncGetXMLString from each request and read
    ''' with FnRtnEntColValue. FuncSetXMLString writes it back into every reply, so a change such as
    ''' the evTaskName set in FnFetchFrmDB reaches the client.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ' Defining  Form level Variables
    Private _ParentMnuId, strRtn(1) As String
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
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
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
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
    Dim strKeyID As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Main screen dataset. FnSetToDB, FnFetchFrmDB and FnCallFrmUIEvent refill it from the request
    ''' and serialise it back. It carries tables such as TBLCONTROL, TBLCONTROLDEF, CUS_tCusMst and
    ''' CUS_tShrAcctMst.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    ''' <summary>
    ''' Holds the parse of the request made by FnAssgnEvToStr. Some paths serialise ds rather than
    ''' dsRtn (draft update, loan fetch, queue restore, delete), so an edit made to one of the two
    ''' is not seen in the other.
    ''' </summary>
    Dim ds As New DataSet
    Dim DsSel As New DataSet
    Dim dss As New DataSet
    Dim dsdraft As New DataSet
    Dim dsChrgTmp As New DataSet
    Dim dsnew As New DataSet
    Dim DsObj As New DataSet
    Dim dsAddRef, dsAdd As New DataSet
    Dim dsDesc As New DataSet
    Dim dssnew As New DataSet
    Dim dssupd As New DataSet
    Dim dsreturn As New DataSet
    Dim DRW, dradd As DataRow
    ''' <summary>
    ''' Each array here has upper bound 2, giving three slots. By the convention used throughout,
    ''' slot 0 carries a status, with "-1" leading to commit, and slot 1 carries an XML payload or
    ''' message.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
    ''' <summary>
    ''' inti counts rows in the charge-id join of FnCallFrmUIEvent, and IntVald counts child-record
    ''' errors in FnDeleteFrmDB.
    ''' </summary>
    Dim inti, IntVald As Integer
#End Region

#Region "Constructor Section"
    ''' <summary>
    ''' Parses the request twice: first through FnAssgnEvToStr into DSRet, then into dsRtn. It
    ''' stamps the business date into TBLCONTROL, opens and closes a connection under strUnqID, and
    ''' returns "-1" with the serialised dsRtn.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim DSRet As New DataSet
        Dim StrRet(2) As String
        Try
            DSRet.DataSetName = "DETAIL"


            ' Must run first, because it fills strUnqID and strconn, which the connection call
            ' below needs.
            Call FnAssgnEvToStr(strXml, ColnEntVar, DSRet)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TransDt starts as the business date carried in evBusnsDt rather than any value sent
            ' with the request.
            dsRtn.Tables("TBLCONTROL").Rows(0)("TransDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region


#Region "Property Declarations"

    Public Property ParentScrId() As String
        Get
            Return (_ParentScrId)
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' FnSetToDB overwrites the backing field with evScrId on every call, so a value set through
    ''' this property does not reach the unauthorised-queue insert.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return (_ParentMnuId)
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            Return (_ParentXML)
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region
#Region "Assigning value to string"
    ''' <summary>
    ''' Shared entry step. It parses strXML into DS and the ColnEntVar field and takes the
    ''' connection string from configuration. It then copies the menu, user, time, language,
    ''' operation tag, branch and screen ids from the entity collection into fields read by the
    ''' other methods. It writes those fields directly and returns nothing.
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
            ' The connection key is user, menu and time run together with every space removed.
            ' User "u1", menu "m2" and time "10 30" give "u1m210 30" and then "u1m21030"; two
            ' requests with the same three values get the same key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Setting value into database"

    ''' <summary>
    ''' Writes the screen to the database according to the operation tag. NC and GC insert a loan
    ''' and queue it for authorisation, MC updates it, NF and GF insert or update a draft, A
    ''' approves and R rejects. Every branch except MC begins a serializable transaction. The
    ''' Finally block rolls back if strtxnflag is still "Y" and always closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim result, temp, tmpps, temp1 As DataSet
        Dim DtCount, i, m, siz1, r, rcnt, clcnt, j As Integer
        Dim shrtype, EmpNoHd, LoanId, Autono, Oprtnhd, tmpps1, strBusnsDt, t1, f1 As String
        Dim c, l, m1, deptcodes, memtyp, memcode As String
        Dim strAddresses, AddFields As String
        Dim type, i1 As Integer
        Dim p1, newtexts As String
        Dim dss As DataSet
        Dim ii, j1, balrows As Integer
        Dim strzerobal As String
        Dim StrRejRet() As String
        Try
            temp1 = New DataSet
            temp = New DataSet
            result = New DataSet
            tmpps = New DataSet
            c = "0"
            ' "-1" means commit. A failing step sets it to "0", and nothing in this method sets it
            ' back, so one failure forces rollback.
            StrCommitFld = "-1"
            ' ds and dsRtn are parsed from the same XML. The unauthorised queue and the draft
            ' update store ds, while the loan DAL calls and the reply use dsRtn.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            EmpNoHd = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strTblName = dsRtn.Tables(0).TableName
            LoanId = dsRtn.Tables("TBLCONTROL").Rows(0)("LoanID")
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            Oprtnhd = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' This second assignment is the one later calls use, so the queue key is EmpNo and
            ' DEmpNo joined by "|". EmpNo "E5" and DEmpNo "D5" give "E5|D5"; the BranchId form
            ' built above is discarded.
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("DEmpNo")
            tmpps1 = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The branch passed to the unauthorised-queue calls is fixed at "1", replacing the
            ' evBrId value read by FnAssgnEvToStr.
            StrOprBrId = "1"
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZABLE)
                ' "Y" marks an open transaction, so an exception before the commit or rollback
                ' below is undone by the Finally block.
                strtxnflag = "Y"
                strXml = objTDll.FnDSToXML(ds)
                ' The record is queued only when a screen id arrived and FnFetchFrmUnAuth returns
                ' "0". Any other fetch result leaves StrCommitFld at "-1", and the loan insert
                ' alone decides the outcome.
                If _ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, Oprtnhd, tmpps1, strBusnsDt, strXml)
                        ' A failed queue insert rolls back the whole operation, including the loan
                        ' insert that follows.
                        If Ret(0) <> "-1" Then StrCommitFld = "0"
                    End If
                End If
                t1 = objTDll.FnDSToXML(dsRtn)
                ' The loan row is written from the dsRtn XML, keyed by EmpNo and LoanID.
                strLclRet = objdal.FnInsLoanMst(strUnqID, EmpNoHd, LoanId, t1)
                ' Both outcomes append the same P006 message; only the returned status and the
                ' commit or rollback (on the DAL's and the queue's results) differ.
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If
                ' NC and GC return here with their own status and skip the common reply at the
                ' end; the Finally block still closes the connection.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "MC" Then
                ' MC begins no transaction in this branch and neither sets strtxnflag nor reads
                ' StrCommitFld. The DAL status alone picks commit or rollback, and P001 is
                ' appended either way.
                t1 = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnUpdateLoanMst(strUnqID, EmpNoHd, LoanId, t1)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet
            ElseIf strOPRTN = "NF" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZABLE)
                strtxnflag = "Y"

                strscreenxml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                ' Message and commit are chosen in two passes on the same flag, so they agree.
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
                ' GF replaces the draft identified by HDU_PK_ID with the serialised ds, using the
                ' same message and commit rules as NF.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZABLE)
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
                ' Approval first removes the record keyed by HDU_PK_ID through FnDelAuthRec
                ' without checking its result. It then asks FnAppLoanMst to approve the loan, and
                ' the code in strAppRet(0) selects one of the paths below.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZABLE)
                strtxnflag = "Y"
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                objdal.FnDelAuthRec(strUnqID, strPKID)
                f1 = objTDll.FnDSToXML(dsRtn)
                m1 = dsRtn.Tables("TBLCONTROL").Rows(0)("LoanID")
                strAppRet = objdal.FnAppLoanMst(strUnqID, StrBrId, EmpNoHd, m1)
                ' P003 is appended before the outcome is known, so paths that keep strerrmsg
                ' report it next to their own message id.
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                ' Code "1" is the full approval. strAppRet(1) is XML whose first cell holds the
                ' complete stored screen as nested XML. The other columns of that row are fields
                ' stamped onto the rebuilt dataset and its grids.
                If strAppRet(0) = "1" Then
                    Dim RetDs As New DataSet
                    Dim ss As String

                    dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                    RetDs = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                    dsnew = RetDs.Copy
                    ' Column 0 holds the nested screen XML, so the loop starts at 1. Each
                    ' remaining column is added to CUS_tCusMst if missing and written into every
                    ' row unless its value is empty.
                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                        Call FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "CUS_tCusMst")
                    Next
                    Dim objAdp As Object
                    ' Grid contents are stored as XML inside a cell. They are converted to element
                    ' form, reparsed and renamed ITEMDET so FnAssignToDSApp can find the table,
                    ' stamped with the same columns, and written back in attribute form. An empty
                    ' cell or a grid with no rows is left as it is.
                    objAdp = dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                    If objAdp <> "" Then
                        result = objTDll.FnXMLToDS(objAdp, "")
                        If result.Tables.Count > 0 Then
                            If result.Tables(0).Rows.Count > 0 Then
                                objAdp = objTDll.FnXMLInEltFrmt(result)
                                result = objTDll.FnXMLToDS(objAdp, "")
                                result.Tables(0).TableName = "ITEMDET"
                                For j = 1 To dssupd.Tables(0).Columns.Count - 1
                                    Call FnAssignToDSApp(result, dssupd.Tables(0).Columns(j).ToString, dssupd.Tables(0).Rows(0)(j), "ITEMDET")
                                Next
                                dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(result)
                            End If
                        End If
                    End If
                    Dim objAdp1 As Object
                    ' The member-type grid takes the same round trip as the detail grid but
                    ' without the row-count check, so it runs whenever the cell is non-empty.
                    objAdp1 = dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                    If objAdp1 <> "" Then
                        temp = objTDll.FnXMLToDS(objAdp1, "")
                        objAdp1 = objTDll.FnXMLInEltFrmt(temp)
                        temp = objTDll.FnXMLToDS(objAdp1, "")
                        temp.Tables(0).TableName = "ITEMDET"
                        For j1 = 1 To dssupd.Tables(0).Columns.Count - 1
                            Call FnAssignToDSApp(temp, dssupd.Tables(0).Columns(j1).ToString, dssupd.Tables(0).Rows(0)(j1), "ITEMDET")
                        Next
                        dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(temp)
                    End If
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim RtrnMsg As String = "N"
                    Dim RtrnPrcd As String = "Y"
                    ' EmpNoHd now holds the current customer id. The generated id below is
                    ' compared against it, and it keys the address rows.
                    EmpNoHd = dsRtn.Tables(0).Rows(0)("CusId")
                    Autono = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                    ' The constitution record gives the member code: ConstType "Individual" gives
                    ' "I", "Institution" gives "N", and any other type gives "T".
                    temp1 = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")), "")
                    memtyp = temp1.Tables(0).Rows(0)("ConstType")

                    If memtyp = "Individual" Then
                        memcode = "I"
                    ElseIf memtyp = "Institution" Then
                        memcode = "N"
                    Else
                        memcode = "T"
                    End If
                    ' The branch id is padded to three characters. "7" becomes "007", "12" becomes
                    ' "012", an empty id becomes "00", and three or more characters stay
                    ' unchanged.
                    If Len(StrBrId) <= 1 Then
                        StrBrId = "00" & StrBrId
                    ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                        StrBrId = "0" & StrBrId
                    End If
                    ' ShrType, filled from the product's PrdShrtDesc by FnCallFrmUIEvent, gives
                    ' the prefix. "ASREP" or "ASINST" in any case gives "A", exactly "BS" gives
                    ' "B", and anything else gives "N".
                    ss = dsnew.Tables("TBLCONTROL").Rows(0)("ShrType")
                    If UCase(ss) = "ASREP" Or UCase(ss) = "ASINST" Then
                        ss = "A"
                    ElseIf ss = "BS" Then
                        ss = "B"
                    Else
                        ss = "N"
                    End If

                    ' The customer id is the prefix, padded branch, member code, the fixed "0"
                    ' held in c, and AutoNum. "A", "007", "I", "0" and "45" give "A007I045".
                    newtexts = ss & StrBrId & memcode & c & Autono
                    ' Only when the built id differs from the current one is NewCusID set and a
                    ' P010 message appended, carrying the CusID caption and the new id.
                    If EmpNoHd.Trim <> newtexts.Trim Then
                        dsnew.Tables("TBLCONTROL").Rows(0)("NewCusID") = newtexts.Trim
                        StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                        StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & newtexts, "")
                    End If

                    ' When charges are selected, their approval time and user are stamped on every
                    ' CUS_tAcctCharges row.
                    SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                    If SelectedItems <> "" Then
                        FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                        FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                    End If
                    ' RtrnMsg "N" and RtrnPrcd "Y" go with approval, while the reject branch
                    ' passes "R" and "N". The customer master is updated from the serialised
                    ' dsnew, not from dsRtn.
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, RtrnMsg, RtrnPrcd, strOPRTN, _ScrXmlCaption)
                    ' Runs the child-approval check against the request dataset ds. Blocking rows
                    ' turn strLclRet(0) into "0" and put the error messages into strLclRet(1).
                    FnChkChildApproval(strUnqID, ds, strLclRet)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' On failure, the DAL's message replaces everything accumulated, the
                    ' transaction is rolled back and the method returns at once. strtxnflag is
                    ' "N", so the Finally block only closes the connection.
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        Return strLclRet
                    End If
                    If strLclRet(0) = "-1" Then
                        ' After the master update, the queue entry for the menu and screen value
                        ' is removed; a failed removal blocks commit.
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If
                    ' Addresses are written only when both the master update and the queue removal
                    ' succeeded.
                    If strLclRet(0) = "-1" Then

                        dss = dsnew.Copy

                        ' The first column of TBLCONTROL holds the addresses as XML; an empty
                        ' value skips the address write.
                        strAddresses = dss.Tables("TBLCONTROL").Rows(0)(0)
                        If strAddresses <> "" Then
                            dsAddRef = objTDll.FnXMLToDS(strAddresses, "")
                            strAddresses = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strAddresses, "")
                            ' dsAdd holds one ITEMDET row that is reused for every address.
                            ' Columns are created on the first pass, and each later address
                            ' overwrites the same row before it is serialised.
                            dsAdd = New DataSet
                            dsAdd.Tables.Add("ITEMDET")
                            dradd = dsAdd.Tables("ITEMDET").NewRow
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""
                            For r = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For clcnt = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If r = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(clcnt).ColumnName)
                                    End If
                                    dsAdd.Tables("ITEMDET").Rows(0)(clcnt) = dsAddRef.Tables(0).Rows(r)(clcnt)
                                Next

                                ' The stamped columns are added on the first address only. They
                                ' stay on the reused row, so every later address is serialised
                                ' with the same values.
                                If r = 0 Then
                                    For clcnt = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(clcnt).ToString, dssupd.Tables(0).Rows(0)(clcnt), "ITEMDET")
                                    Next
                                End If

                                strAddresses = objTDll.FnXMLInAttrFrmt(dsAdd)
                                ' Each address is tagged with purpose "CUS", the customer id and
                                ' sub-id "1". FnAssignAddsToDS then adds approval and creation
                                ' fields for the current tag "A".
                                AddFields = FnAssignAddsToDS("CUS", EmpNoHd, "1", strAddresses, strCrtdDtTime, strCrtdBy, strOPRTN)
                                stradd = stradd & AddFields
                            Next

                            ' Each fragment carries its own NewDataSet root, so all roots are
                            ' stripped and one is wrapped around the whole string.
                            ' "<NewDataSet><a/></NewDataSet><NewDataSet><b/></NewDataSet>" becomes
                            ' "<NewDataSet><a/><b/></NewDataSet>".
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"

                            ' The combined address XML is saved in the same transaction; a failure
                            ' blocks commit.
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")

                            If StrAddRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If

                    End If

                    If StrCommitFld = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf strAppRet(0) = "2" Then
                    ' Code "2" only selects message P014 and leaves the commit decision to
                    ' StrCommitFld.
                    strMsgID = "P014"
                ElseIf strAppRet(0) = "3" Then
                    ' Codes "3" and "5" force rollback, with messages P007 and P008.
                    strMsgID = "P007"
                    StrCommitFld = "0"
                ElseIf strAppRet(0) = "4" Then
                    ' Code "4" runs the DAL child-approval check on dsRtn and then the same
                    ' product-level check as code "1". On success the queue entry is removed and
                    ' V040 is reported.
                    strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                    FnChkChildApproval(strUnqID, ds, strLclRet)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' On failure this rolls back at once and keeps StrCommitFld at "0", so the
                    ' common step below takes its rollback path as well.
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
                        If strLclRet(0) <> "-1" Then StrCommitFld = "0"
                        strMsgID = "V040"
                    End If
                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"
                    StrCommitFld = "0"
                End If

                ' An empty id adds no message. strMsgID is an instance field and is not reset by
                ' this method.
                If strMsgID = "" Then
                    strerrmsg = strerrmsg
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                End If
                ' Commit and the returned status for approval both follow StrCommitFld.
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
                ' Rejection asks the queue to reject the entry first. Only when that returns "-1"
                ' is the customer master updated, with RtrnMsg "R", RtrnPrcd "N" and an empty
                ' caption.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZABLE)
                strtxnflag = "Y"
                StrRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                If StrRejRet(0) = "-1" Then
                    Dim RtrnMsg As String = "R"
                    Dim RtrnPrcd As String = "N"
                    strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, RtrnMsg, RtrnPrcd, strOPRTN, "")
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
                    StrCommitFld = "0"
                    ' A failed reject returns the queue's own status code rather than "0".
                    StrRet(0) = StrRejRet(0)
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
            ' NF, GF, A and R reach this common reply. A tag that matches no branch also arrives
            ' here with no database work; StrRet is an instance field, so this call does not set
            ' its status slot.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Covers an exception raised while a transaction was open; the normal paths set
            ' strtxnflag to "N" once they commit or roll back.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            ' The connection is closed on every path, including the early returns of NC, GC and a
            ' failed approval.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "Member Check Approval"
    ''' <summary>
    ''' Asks the DAL whether product-level child records block approval of the account in ds. It
    ''' uses the branch from CUS_tCusMst, the product and account id from CUS_tShrAcctMst, and the
    ''' business date from the entity collection. Results come back only through the ByRef
    ''' strLclRet, because the function's own return value is never assigned.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dsChkBo As DataSet
            Dim BoCnt, k As Integer
            Dim StrErrrNo, AccLongNm, strAppDay As String
            Dim strReturn() As String
            Dim DynaMsg As String

            strReturn = New String(2) {}


            strAppDay = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

            AccLongNm = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
            strReturn = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, AccLongNm, strAppDay)

            ' When the caller has already failed, its message becomes the base, so the child
            ' errors are appended to it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            dsChkBo = New DataSet
            ' A status of "0" means blocking rows exist; any other status leaves strLclRet
            ' untouched. For each row, ERRORNO names a message resource and VALUE fills its
            ' parameters. Every row forces strLclRet(0) to "0" and replaces strLclRet(1) with the
            ' growing message.
            If strReturn(0) = "0" Then

                dsChkBo = objTDll.FnXMLToDS(strReturn(1), "")
                BoCnt = dsChkBo.Tables(0).Rows.Count - 1
                For k = 0 To BoCnt

                    strLclRet(0) = strReturn(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChkBo.Tables(0).Rows(k)("ERRORNO"), strlang, "MSG")
                    DynaMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChkBo.Tables(0).Rows(k)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChkBo.Tables(0).Rows(k)("ERRORNO"), "ERROR", DynaMsg, "")
                    strLclRet(1) = strerrmsg

                Next

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Fetching From Database"

    ''' <summary>
    ''' Loads screen data by operation tag. M and V fetch an existing loan, N checks for an existing
    ''' loan and reserves a new id, G goes straight to the common reply, U restores a record from
    ''' the unauthorised queue, and H does nothing. Only a connection is opened; no transaction is
    ''' begun, and the Finally block closes it.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim DSCUSMST As DataSet
        Dim strRStatus As String
        Dim NewNum, NewNums, newnum1, newnum2 As String
        Dim VOfcID, strXmlAdd, modcount As String
        Try
            DSCUSMST = New DataSet

            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
            strCusId = dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            ' LnType and LoanID must exist in TBLCONTROL for every tag, because they are read
            ' before the branch is chosen.
            Dim LoanType As String = dsRtn.Tables("TBLCONTROL").Rows(0)("LnType")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("EmpNo")
            Dim LoanID As String = dsRtn.Tables("TBLCONTROL").Rows(0)("LoanID")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Or strOPRTN = "V" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Loan details are fetched by EmpNo and LoanID. Only status "-1" copies them into
                ' TBLCONTROL of ds, which is the dataset the reply serialises.
                strLclRet = objdal.FnFetchLoanDetl(strUnqID, strCusId, LoanID)

                If strLclRet(0) = "-1" Then

                    Dim dsmain1 As DataSet
                    Dim dsret11 As DataSet
                    Dim dsret22 As DataSet

                    dsmain1 = New DataSet
                    dsret11 = New DataSet
                    dsret22 = New DataSet

                    dsret22 = objTDll.FnXMLToDS(strLclRet(1), "")


                    With ds.Tables("TBLCONTROL").Rows(0)
                        .Item("LnType") = dsret22.Tables(0).Rows(0)("LnType")
                        .Item("LnAmt") = dsret22.Tables(0).Rows(0)("LnAmt")
                        .Item("Outstd") = dsret22.Tables(0).Rows(0)("Outstd")
                        .Item("RtInt") = dsret22.Tables(0).Rows(0)("RtInt")
                        .Item("TotIns") = dsret22.Tables(0).Rows(0)("TotIns")
                        .Item("FrstIns") = dsret22.Tables(0).Rows(0)("FrstIns")
                        .Item("RstIns") = dsret22.Tables(0).Rows(0)("RstIns")
                        .Item("FrstInt") = dsret22.Tables(0).Rows(0)("FrstInt")
                        .Item("StrDt") = dsret22.Tables(0).Rows(0)("StrDt")
                        .Item("EndDt") = dsret22.Tables(0).Rows(0)("EndDt")
                        .Item("CurIns") = dsret22.Tables(0).Rows(0)("CurIns")
                        .Item("TransDt") = dsret22.Tables(0).Rows(0)("TransDt")


                    End With
                End If
                ' "0" means no loan was found. V017 is appended and the status becomes "1", not
                ' "0".
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet

                End If

                ' Any status other than "0" falls through to a "-1" reply.
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return strLclRet
            ElseIf strOPRTN = "N" Then

                ' Fnloanvalid's first cell is "Y" when the employee already has a loan of this
                ' type. That rejects the request with status "0" and a fixed ERRMSG document that
                ' replaces strerrmsg.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strLclRet = objdal.Fnloanvalid(strUnqID, strCusId, LoanType)
                Dim IincFST As DataSet = New DataSet
                IincFST = objTDll.FnXMLToDS(strLclRet(1), "")
                If IincFST.Tables(0).Rows(0)(0) = "Y" Then
                    StrRet(0) = "0"
                    Dim errmsg1 As String = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Already Loan Available</MSGVALUE></Process></ERRMSG>"

                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, errmsg1)
                    Return StrRet
                Else
                    ' Otherwise a new LoanID comes from the sequence with purpose "HBL" and no
                    ' branch. FnGetAutoNum reads the next value without the SetNextValue call that
                    ' FnSetAutoNum makes. CurIns starts at 0, and the reply is built at label L.
                    Dim LoanAuto As String = FnGetAutoNum(strUnqID, "HBL", "")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("LoanID") = LoanAuto
                    dsRtn.Tables("TBLCONTROL").Rows(0)("CurIns") = 0
                    StrRet(0) = "-1"

                End If

            ElseIf strOPRTN = "G" Then

                ' G skips all fetching.
                GoTo L

            ElseIf strOPRTN = "U" Then
                Dim dsmamas As New DataSet
                ' U loads the queued entry by HDU_PK_ID. Its first cell is the whole screen XML
                ' saved at queue time, which replaces ds before the key is put back.
                strKeyID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                If strRtn(0) = "-1" Then
                    DSCUSMST = objTDll.FnXMLToDS(strRtn(1), "")
                    ds = New DataSet
                    ds = objTDll.FnXMLToDS(DSCUSMST.Tables(0).Rows(0)(0), "")
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID

                    ' Queued values are copied from the first table of the restored dataset into
                    ' TBLCONTROL. When that first table is TBLCONTROL itself, each field is
                    ' written onto itself.
                    With ds.Tables("TBLCONTROL").Rows(0)
                        .Item("DBranchID") = ds.Tables(0).Rows(0)("DBranchID")
                        .Item("BranchID") = ds.Tables(0).Rows(0)("BranchID")
                        .Item("DEmpNo") = ds.Tables(0).Rows(0)("DEmpNo")
                        .Item("EmpNo") = ds.Tables(0).Rows(0)("EmpNo")
                        .Item("LoanID") = ds.Tables(0).Rows(0)("LoanID")
                        .Item("DLnType") = ds.Tables(0).Rows(0)("DLnType")
                        .Item("LnType") = ds.Tables(0).Rows(0)("LnType")
                        .Item("LnAmt") = ds.Tables(0).Rows(0)("LnAmt")
                        .Item("Outstd") = ds.Tables(0).Rows(0)("Outstd")
                        .Item("RtInt") = ds.Tables(0).Rows(0)("RtInt")
                        .Item("TotIns") = ds.Tables(0).Rows(0)("TotIns")
                        .Item("FrstIns") = ds.Tables(0).Rows(0)("FrstIns")
                        .Item("RstIns") = ds.Tables(0).Rows(0)("RstIns")
                        .Item("FrstInt") = ds.Tables(0).Rows(0)("FrstInt")
                        .Item("StrDt") = ds.Tables(0).Rows(0)("StrDt")
                        .Item("EndDt") = ds.Tables(0).Rows(0)("EndDt")
                        .Item("CurIns") = ds.Tables(0).Rows(0)("CurIns")
                        .Item("TransDt") = ds.Tables(0).Rows(0)("TransDt")
                    End With

                    With ds.Tables("TBLCONTROLDEF").Rows(0)
                        .Item("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    End With

                End If

                ' A failed queue read is answered with V017 and status "1", like a missing loan.
                If strRtn(0) <> "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet

                End If
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return strLclRet
            ElseIf strOPRTN = "H" Then


            End If
' Common reply for N, G, H and any unmatched tag. evTaskName is set to "ChkLstBoxLoad" in the
' entity collection so the reply carries it, and dsRtn is returned. Only N sets StrRet(0) in this
' call.
L:

            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region

#Region "Delete Mem code "
    ''' <summary>
    ''' Deletes the customer in ds inside one serializable transaction. FnCusMstAppChk first decides
    ''' whether child records must be checked. Without blocking children, the unauthorised entries
    ''' and then the customer master are deleted. StrCommitFld picks commit or rollback, and
    ''' IsTrnsEnable lets the Finally block roll back after an exception.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsChkdDep As DataSet
        Dim StrMsgParam, StrMsgPrm As String
        Dim AuthFlg, StrMasAppMsg As String
        Dim strChkBoChld(2), StrRetLcl(2) As String
        Dim CtTP As Integer
        Dim Autono, m, newnum, Newitem_cnt, SelectedItems, CustTypeHdn As String
        Dim DSChrg As DataSet
        Dim result, temp, tmpps As DataSet
        Dim m1Cnt As Integer
        Dim inRcate, Oprtnhd, EmpNoHd, tmpps1, s, tmps, deptcodes As String
        Dim p1, newtext, newtexts As String
        Dim modcount As String
        Dim strCusIsAct As String
        Dim IsTrnsEnable As Boolean
        Try
            strChkBoChld(0) = "-1"
            StrRetLcl(0) = "-1"
            dsChkdDep = New DataSet

            strCusIsAct = "-1"
            StrCommitFld = "-1"

            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)

            ' The first table of ds must hold BrId and CusID, and CUS_tCusMst must hold MemLName,
            ' which becomes the display field. ScrMVal and MnuID are written into TBLCONTROL
            ' before serialising.
            StrBrId = ds.Tables(0).Rows(0)("BrId")
            strCusId = ds.Tables(0).Rows(0)("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

            ' The screen value is branch and customer joined by "|": BrId "7" and CusID "C9" give
            ' "7|C9".
            strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' strXml is rebuilt from ds after those writes and is what FnDelCusMst receives.
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.SERIALIZABLE)
            IsTrnsEnable = True

            'Check for child records before deleting
            strCusIsAct = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            ' A "-1" result sends the delete through the child-record check; any other result goes
            ' straight to deletion.
            If strCusIsAct = "-1" Then

                strChkBoChld = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                ' Existing children block the delete. Each row's ERRORNO message, filled from
                ' VALUE, is appended as a validation message, and StrCommitFld "0" forces
                ' rollback.
                If strChkBoChld(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If strChkBoChld(0) <> "-1" Then
                    dsChkdDep = objTDll.FnXMLToDS(strChkBoChld(1), "")
                    For IntVald = 0 To dsChkdDep.Tables(0).Rows.Count - 1

                        StrMsgParam = objTDll.FNReadResource(dsChkdDep.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        StrMsgPrm = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChkdDep.Tables(0).Rows(IntVald)("VALUE"), StrMsgParam)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChkdDep.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", StrMsgPrm, "")
                        strChkBoChld(0) = "0"
                        strChkBoChld(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)


                    Next
                Else
                    ' Unauthorised entries for the menu and screen value are removed before the
                    ' customer master, so a failure here stops the master delete.
                    strChkBoChld = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If strChkBoChld(0) <> "-1" Then 'Errror 
                        StrCommitFld = "0"
                    End If
                    If strChkBoChld(0) = "-1" Then
                        strChkBoChld = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If strChkBoChld(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If strChkBoChld(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strChkBoChld(0) = "-1"
                            strChkBoChld(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' A failed master delete replaces the accumulated messages with the
                            ' DAL's own message.
                            strerrmsg = strChkBoChld(1)
                            strChkBoChld(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        ' Slot 0 gets "1" when the queue removal fails. The returned status comes
                        ' from StrCommitFld, so the caller sees "0".
                        strChkBoChld(0) = "1"
                        strChkBoChld(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                    End If
                End If
            Else
                strChkBoChld = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If strChkBoChld(0) <> "-1" Then 'Errror 
                    StrCommitFld = "0"
                End If
                If strChkBoChld(0) = "-1" Then
                    strChkBoChld = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If strChkBoChld(0) <> "-1" Then 'Errror 
                        StrCommitFld = "0"
                    End If

                    If strChkBoChld(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strChkBoChld(0) = "-1"
                        strChkBoChld(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = strChkBoChld(1)
                        strChkBoChld(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strChkBoChld(0) = "1"
                    strChkBoChld(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                End If

            End If

            ' The returned status follows the commit flag alone; slot 1 carries the message XML
            ' chosen above.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                IsTrnsEnable = False
                StrRetLcl(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                IsTrnsEnable = False
                StrRetLcl(0) = "0"
            End If

            StrRetLcl(1) = strChkBoChld(1)
            Return StrRetLcl

        Catch ex As Exception
            Throw
        Finally
            ' IsTrnsEnable is cleared after each explicit commit or rollback, so this rollback
            ' runs only when an exception interrupted the open transaction.
            If IsTrnsEnable Then objtxn.FuncRollbackTransaction(strUnqID)
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Hot Key Function "
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim objList As Collection
        Dim objParam As Collection
        Dim i As Integer
        Dim strNmKey As String
        Dim dsLst As DataSet
        Dim strAddRsvd As String
        Dim StrOnlSeq As String
        Dim strRtnListItem As String
        Try
            objList = New Collection
            objParam = New Collection
            dsLst = New DataSet
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' Insert code to populate DS into list
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    ' A null PrdID or an empty table gives "Manual". When the column is missing,
                    ' strPrdId keeps the value an earlier call left in the field.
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

                objParam.Add("@P_PrdID")
                objList.Add(strPrdId)

            End If
            ' FuncInitComp is called on the list component before the lookup.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, objList, objParam)
            strRtnListItem = objTDll.FnDSToXML(DsObj)
            Return strRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region
#Region "Screen Logic"
    ''' <summary>
    ''' Handles a client control change. TXTConstCode validates the constitution and redraws the
    ''' member and dependent controls. CBOCustomerType redraws them as for an individual. TXTPrdID
    ''' validates the product, copies its repatriation flag and short description, and collects its
    ''' charge ids. It returns the strLclRet field with the serialised dsRtn in slot 1.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim type, result, DsPrdSrt, nedchg As DataSet
        Dim mtype, desc1, PrdID, ConsType, requi, ChrgId, strXmlStr As String
        Dim strErrCntrl, textvalue, newtexts As String
        Dim strPrdType, StrStartDt, strDefCr, strPPrdId As String
        Dim DsAddrGrid As DataSet
        Dim strval, P_Purp As String
        Dim ProdLen, PrdBP As String
        Try
            Dim Ret(2) As String
            type = New DataSet

            ' strLclRet is a field, so slot 0 is reset to "-1" for each event; a branch that fails
            ' validation sets it to "0".
            strLclRet(0) = "-1"
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These values are read for every event, so CUS_tCusMst and CUS_tShrAcctMst with BrID,
            ' CusID, ConstCode and PrdID must be present even when the control does not use them.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
            Dim ConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If ConstCode <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, ConstCode)
                type = objTDll.FnXMLToDS(strLclRet(1), "")
                ' A lookup that returns no table or no row marks the code as invalid, which leads
                ' to a V002 message naming the ConstCode caption.
                If type.Tables.Count = 0 OrElse type.Tables(0).Rows.Count = 0 Then strLclRet(0) = "0"

                If strLclRet(0) = "-1" Then
                    type = objTDll.FnXMLToDS(strLclRet(1), "")
                    Dim ConstType As String
                    ' Only "Individual" maps to "I"; every other constitution type is treated as
                    ' "O".
                    If type.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        ConstType = "I"
                    Else
                        ConstType = "O"
                    End If

                    ' The full type text is kept in ConstypeHdn because the product branch reads
                    ' it later to choose between "I" and "O" without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = type.Tables(0).Rows(0)("ConstType")

                    ' FntaskMember runs first because it recreates TBLOMTASK, and Fntask then
                    ' appends its rows after the member rows. A customer type other than "Member"
                    ' or "Non Member" skips the rebuild, so Fntask appends to the table that is
                    ' already there.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem", "")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem", "")
                    End If

                    Call Fntask(dsRtn, "", ConstType)

                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    newtexts = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", newtexts, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If


            ElseIf ctrlname = "CBOCustomerType" Then

                ' Changing the customer type always redraws the dependent controls as for an
                ' individual, whatever ConstypeHdn holds.
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    Call FntaskMember(dsRtn, "Mem", "")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    Call FntaskMember(dsRtn, "NonMem", "")
                End If
                Call Fntask(dsRtn, "", "I")


            ElseIf strPrdId <> "" And ctrlname = "TXTPrdID" Then

                ' A status of "-1" accepts the product; any other status produces V002 naming the
                ' PrdID caption.
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then

                    Dim dsShraccdetl As DataSet
                    Dim ConstType As String
                    dsShraccdetl = New DataSet

                    dsShraccdetl = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")

                    If dsShraccdetl.Tables.Count > 0 Then
                        ' HasRepatriate feeds WhetherRepatriate, which FntaskMember reads just
                        ' below to show or hide the repatriation controls. PrdShrtDesc feeds
                        ' ShrType, which FnSetToDB turns into the customer-id prefix.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsShraccdetl.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsShraccdetl.Tables(0).Rows(0)("PrdShrtDesc")

                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            ConstType = "I"
                        Else
                            ConstType = "O"
                        End If


                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem", "")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem", "")
                        End If

                        Call Fntask(dsRtn, "", ConstType)
                    End If
                    ' Charge ids for the product are joined by "|" and replace what ChargeId
                    ' already held: rows C1, C2 and C3 give "C1|C2|C3", and a single row adds no
                    ' separator.
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' The string status is compared with the number -1, so "-1" matches.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1) Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If

                        Next
                    End If
                    ' The product counts as valid even if the charge lookup failed; ChargeId then
                    ' keeps its earlier value.
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    newtexts = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", newtexts, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If


            End If
            ' Slot 1 is rebuilt from dsRtn here. A V002 text stored in it above reaches the client
            ' through strerrmsg inside this XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
#End Region


#Region "Task Function"
    ''' <summary>
    ''' Appends TBLOMTASK rows for the employment, family and dependent controls. "U" and "H" become
    ''' read-only mode, and "AM" first appends rows enabling TXTConstCode and TXTPrdID. The flags
    ''' passed to FnTaskGroup are, in order: enable, visible, read-only, hide row and clear. The
    ''' dataset is changed in place, and the function's return value is never assigned.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim chk As Boolean
        Try
            chk = False

            If strmode = "U" Then
                strmode = "ReadOnly"

            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then
                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)


            End If

            If strmode <> "ReadOnly" Then

                ' For an editable individual the controls are enabled and shown; for any other
                ' constitution they are disabled and their rows hidden.
                If strCons = "I" Then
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
                ' For a read-only individual the controls are shown but locked; for any other
                ' constitution they are locked with their rows hidden.
                If strCons = "I" Then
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
#End Region

#Region "Task Member Function "
    ''' <summary>
    ''' Rebuilds TBLOMTASK in ds from scratch and appends rows for the member controls. "Mem" shows
    ''' the account, product and charge controls, and "NonMem" hides their rows. Any other type
    ''' leaves the new table with only its blank first row. A strmode of "U" or "H" makes the member
    ''' controls read-only.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim Rcol As DataColumnCollection
        Dim Rrow As DataRow

        Dim chk As Boolean
        Dim strComboValue As String
        Try
            chk = False
            ' To clear existing task data
            ds.Tables.Remove("TBLOMTASK")
            ' The Remove just above throws ArgumentException when ds has no TBLOMTASK table, so
            ' callers must pass a dataset that already contains one. The new table gets a row
            ' before any columns exist. That row stays a blank placeholder, because every
            ' FnTaskGroup call here passes IsNewDataRow True and appends a new row.
            ds.Tables.Add("TBLOMTASK")
            Rrow = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(Rrow)
            Rcol = ds.Tables("TBLOMTASK").Columns

            With Rcol
                ' There is one string column per FnTaskGroup parameter. They are added after the
                ' first row, so that row holds DBNull in all of them.
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            strComboValue = ""
            If strCusType = "Mem" Then
                strComboValue = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strComboValue = "HideMemDet"
            Else
                strComboValue = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"

            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If


            If strComboValue = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                    ' The repatriation controls are shown only when WhetherRepatriate is exactly
                    ' "Yes"; otherwise their rows are hidden.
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
                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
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
            ElseIf strComboValue = "HideMemDet" Then
                ' For non-members every member control's row is hidden but left enabled;
                ' TTFTXTConstituent gets no row here.
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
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
#End Region
#Region "Property Declatations"

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString parse in this class and copied onto objdal and objBL
    ''' before their calls.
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
    ''' Caption XML read by FnReadCaption when a message names a field, and passed to the
    ''' customer-master update during approval.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property


#End Region


#Region "Function Section"
    'Comments - Function to Generate sequence number
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        ' When the sequence for Purpose has no current value, it is initialised and the first
        ' value is drawn with the prefix and suffix. Later draws pass strlocation instead, so in
        ' this method prefix and suffix apply only to that first draw. The result is the Value
        ' cell of the returned XML.
        Try
            Dim rstmp, rsNum, rsGetNext As String
            With objseq
                rstmp = .GetCurrentValue(strUnqID, Purpose, "")
                If rstmp = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    rsGetNext = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    FnSeqNoGen = objTDll.FnXMLToDS(rsGetNext, "").Tables(0).Rows(0)("Value")
                Else
                    rsGetNext = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = objTDll.FnXMLToDS(rsGetNext, "").Tables(0).Rows(0)("Value")
                End If
            End With

        Catch ex As Exception
            Throw
        End Try
    End Function

    'Functional Purpose - Control can be enabled/ read -only/visible/clear/set focus/make hide by a single function.If you
    'want to assign different purpose different functions appropriately.

    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Dim FRownum As Integer
        Dim NewRow As DataRow
        Try
            ' On an empty table FRownum is -1. Without IsNewDataRow the write to row -1 throws;
            ' with it, the index becomes 0 and a row is added.
            FRownum = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            'To decide the existing record to be modified
            If IsNewDataRow = True Then
                FRownum = FRownum + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= FRownum Then
                    NewRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(NewRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(FRownum)("CTLID") = CtlID
            ' A Char parameter left at Nothing holds Chr(0), so this test separates an omitted
            ' flag from "y" or "n".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("CLEARCTL") = ""
            End If
            ' Visual Basic string comparison treats Nothing as "", so an omitted FocusToCtlID and
            ' an empty one both write "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(FRownum)("FOCUSTOCTRL") = ""
            End If


        Catch
            Throw
        End Try
    End Function

#End Region
#Region "Assign Value To Dataset"
    ''' <summary>
    ''' Draws the next value for strPurpose and branch, then records it with SetNextValue. When that
    ''' reports Changed other than "0", its own Value is returned instead. No table or no row
    ''' returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim StrGetNext, sRet As String
            Dim StrResult, StrSetNext As DataSet
            Dim objtemp As Object
            StrResult = New DataSet
            StrSetNext = New DataSet
            With objseq
                StrResult = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If StrResult.Tables.Count > 0 Then
                    If StrResult.Tables(0).Rows.Count > 0 Then
                        StrGetNext = StrResult.Tables(0).Rows(0).Item("Value")
                        StrSetNext = objTDll.FnXMLToDS(.SetNextValue(strUnqID, StrGetNext, strPurpose, "", strBrID), "")
                        If StrSetNext.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            StrGetNext = StrSetNext.Tables(0).Rows(0).Item("Value")
                        End If
                        Return StrGetNext
                    End If

                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose and branch without the SetNextValue step. Tables(0) is
    ''' read without a count check, and a table with no row returns Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim StrGetNext, sRet As String
            Dim StrResult, StrSetNext As DataSet
            Dim objtemp As Object
            StrResult = New DataSet
            StrSetNext = New DataSet
            With objseq

                StrResult = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If StrResult.Tables(0).Rows.Count > 0 Then
                    StrGetNext = StrResult.Tables(0).Rows(0).Item("Value")
                    Return StrGetNext
                End If
            End With

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Function


    ''' <summary>
    ''' Adds bookkeeping columns to every ITEMDET row of one address and returns it in attribute
    ''' form. NC and GC mark it approved by "Auto" when FnChkApprv returns "0", and pending
    ''' send-to-edit otherwise. MC only stamps the modifier. A always marks it approved and adds the
    ''' automatic approver only when FnChkApprv returns "0". Creator and time are stamped for every
    ''' tag.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim i, j As Integer
        Dim strPur As String
        Dim strAddsDS As DataSet

        Try

            strAddsDS = New DataSet
            Dim strAddrsXML As String
            Dim Retu As String
            Dim AddTble As DataTable
            AddTble = New DataTable
            Dim StrApprvRet(2) As String

            strAddsDS = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrApprvRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrApprvRet(0) = "0" Then ' No Approval Exists
                    Call FnAssignToDS(strAddsDS, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these "" assignments only add the
                    ' columns. New columns stay DBNull, and existing values are kept.
                    Call FnAssignToDS(strAddsDS, "LSTAPPRVDBY", "", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "LSTAPPRVDDT", "", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "APPROVE", "N", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "REJECT", "", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                Call FnAssignToDS(strAddsDS, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(strAddsDS, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(strAddsDS, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                'EDIT
                Call FnAssignToDS(strAddsDS, "LSTMODBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(strAddsDS, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                StrApprvRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrApprvRet(0) = "0" Then ' No Approval Exists
                    Call FnAssignToDS(strAddsDS, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    Call FnAssignToDS(strAddsDS, "APPROVE", "Y", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "REJECT", "N", "ITEMDET")
                    Call FnAssignToDS(strAddsDS, "SENDTOEDIT", "N", "ITEMDET")
                End If
                Call FnAssignToDS(strAddsDS, "PURPOSE", Purp, "ITEMDET")
                Call FnAssignToDS(strAddsDS, "ID", KeyFldID, "ITEMDET")
                Call FnAssignToDS(strAddsDS, "SUBID", SubID, "ITEMDET")
            End If
            Call FnAssignToDS(strAddsDS, "CRTDBY", AccessdBy, "ITEMDET")
            Call FnAssignToDS(strAddsDS, "CRTDDT", AccessdDt, "ITEMDET")
            strAddrsXML = objTDll.FnXMLInAttrFrmt(strAddsDS)
            Return strAddrsXML
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' TblNumber is a table name, because DataSet.Tables with a string looks tables up by name; the
    ''' default "0" finds only a table named "0". The method adds a string column when missing and
    ''' writes ItmVal into every row. An empty ItmVal writes nothing.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim i As Integer
        ' Code to assign value to any existing node in a DS(Refer D-FMT-07)
        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(i)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                ' An existing column is written in every row too.
                For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(i)(ItmName) = ItmVal.ToString
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column without checking, so an existing name makes Columns.Add throw. It then
    ''' writes row 0 of the first table, so a table with no rows also throws.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Code to assign value to any existing node in a DS(Refer D-FMT-07)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same contract as FnAssignToDS, but finds the column by comparing each name with the =
    ''' operator before adding it. Callers in FnSetToDB pass table names such as "CUS_tCusMst" and
    ''' "ITEMDET".
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim inti As Integer
        Dim blnColExists As Boolean = False
        ' Code to assign value to any existing node in a DS(Refer D-FMT-07)
        Try
            For inti = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(inti).ColumnName = strItmName Then
                    blnColExists = True
                    Exit For
                End If
            Next
            If Not blnColExists Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For inti = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                ' An empty value leaves every row unchanged, so a newly added column stays DBNull.
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(inti)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region

End Class
End Namespace
