' Serves the screen that keeps investment records (security name, issue, purchase and maturity
' dates, units, face value, prices, book value and interest fields), and also builds control-state
' rows for a customer and share-account form. The XML entry points parse the screen's request
' through objXMLMsg into the event collection ColnEntVar and a DataSet, derive the connection key
' strUnqID from user, menu and time, branch on the operation tag, and, where they touch the
' database, open a connection in objtxn under that key and close it in Finally. Results come back
' as a string array whose slot 0 is a status and slot 1 the response XML with localized messages
' from strerrmsg. Saves queue the record in the unauthorised store before writing it, and approve,
' reject and delete clear that store on success. All request state lives in class fields that each
' call overwrites, so overlapping calls on one instance would mix their values.
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONO.BL_CustInfo
Imports WELNONOFRW
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_CustInfo
Imports WELNONO.CUS.DAL
Imports WELNONO.DAL_WELNONO
Namespace OM_CustInfo
Public Class OM_GOIInvestments
#Region "Declarations"
    ''' <summary>
    ''' Supplies the connection string read in FnAssgnEvToStr; FnDeleteFrmDB takes its string from
    ''' objBConfg instead, a second instance of the same type.
    ''' </summary>
    Dim objBbkConfig As New FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Only its ScrXmlSchema property is set, in the M and N fetch branches; none of its methods
    ''' are called in this class.
    ''' </summary>
    Dim objBL As New ClsBL_DividendReceivedEntry
    Dim objdraft As New FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Record reads and writes and the product and charge lookups go through this object; each call
    ''' passes strUnqID, the key objtxn opened the connection under.
    ''' </summary>
    Dim objdal As New clsDAL_GOIInvestments
    Dim objdalcom As New clsDAL_CusComFunctions
    Dim ObjWELNONO As New clsWELNONO
    ''' <summary>
    ''' Converts between DataSet and XML text (FnDSToXML, FnXMLToDS, FnXMLInAttrFrmt) and reads
    ''' localized message text by code and language through FNReadResource.
    ''' </summary>
    Dim objTDll As New FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' A second instance of the same type, used only by FnAssignDescrFlds.
    ''' </summary>
    Dim objTheDll As New FRW.TTDeveloper.StrManip
    ''' <summary>
    ''' The MC branch of FnSetToDB uses objUnAuth for the unauthorised store, while the other
    ''' callers use objuna; both are instances of the same type.
    ''' </summary>
    Dim objUnAuth As New FRW.TTUnAuthorized.TTUnAuthorized
    Dim objUnAuthuth As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Parses request XML into ColnEntVar and a DataSet, appends coded messages to the strerrmsg
    ''' text, and serialises ColnEntVar, a DataSet and the messages back into response XML.
    ''' </summary>
    Dim objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Keeps connections and transactions keyed by strUnqID; every method here that opens one
    ''' closes it in its Finally block, and commit and rollback are addressed by the same key.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New clsWELNONO
    ''' <summary>
    ''' Sequence generator read by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized

#Region "ADO Net"
    ''' <summary>
    ''' Reads a named event value out of ColnEntVar through FnRtnEntColValue and changes one through
    ''' FnChngEntColValues.
    ''' </summary>
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New FRW.CBS_Config.CBS_Config
#End Region

    Dim objadd As New DAL_Address
    Dim objTTDepr As New FRW.TTDeveloper.StrManip

    ''' <summary>
    ''' Event collection filled by FuncGetXMLString from the request XML; every evXxx value (user,
    ''' menu, screen, branch, operation tag, language, business date, date-time) is read from it,
    ''' and FuncSetXMLString writes it back into each response.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId As String
    Dim _ScrXmlSchema As String
    Dim _ParentXML As String
    Dim strScrChangXML As String
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String

    'Variables declaration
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
    ''' <summary>
    ''' Accumulated response messages: FuncAppendMessage returns the text with one more coded
    ''' message added, and FuncSetXMLString embeds the whole text in the response.
    ''' </summary>
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    ''' <summary>
    ''' Operation tag from evOprtnTag that picks the branch: FnSetToDB tests NC, GC, A, MC and R,
    ''' and FnFetchFrmDB tests M, N, U and V.
    ''' </summary>
    Dim strOPRTN As String
    ''' <summary>
    ''' Key for objtxn and for every DAL and queue call; both places that build it join user, menu
    ''' and date-time, and only FnAssgnEvToStr also strips the spaces.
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
    Dim strSellerCode As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim strFundCode As String
    Dim StrFundName As String
    Dim StrBuyingdate As String
    Dim StrTotalQty As String
    Dim StrNAV As String
    Dim StrTotalAmount As String
    Dim StrBuyID As String
    Dim StrRemainigUnits As String
    Dim StrDividendAmount As String
    Dim StrTotalDividend As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean

    ''' <summary>
    ''' The request DataSet that most responses are serialised from; the U branch of FnFetchFrmDB
    ''' replaces it with the dataset stored in the unauthorised store.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    ''' <summary>
    ''' ds receives FnAssgnEvToStr's parse of the request; the M fetch branch writes the fetched
    ''' record into ds and returns that instead of dsRtn.
    ''' </summary>
    Dim ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
    Dim DRW, dradd As DataRow
    ''' <summary>
    ''' Status arrays declared with three slots; in this class slot 0 carries a status string and
    ''' slot 1 XML or message text, though many are replaced wholesale by arrays returned from
    ''' calls.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
    ''' <summary>
    ''' inti is the loop counter of the charge-id loop in FnCallFrmUIEvent and also the row index
    ''' FnAssignToDS writes to when the column already exists.
    ''' </summary>
    Dim inti, IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String
    Dim strUsrID As String
    Dim strDtTime As String

#End Region

    'Public Functions
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Builds the first response without touching the database: the request is parsed once into
        ' DSet to fill the event fields and again into dsRtn, which goes back with status "-1" and
        ' any messages.
        Try
            Dim DSet As New DataSet
            Dim strReturn(2) As String
            DSet.DataSetName = "DETAIL"
            ' Sets strconn, strUnqID and the other event fields as a side effect; DSet itself is
            ' not read afterwards.
            FnAssgnEvToStr(strXml, ColnEntVar, DSet)
            ''UDC update start
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ''UDC update end
            strReturn(0) = "-1"
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strReturn
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return (_ParentScrId)
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' FnSetToDB and FnDeleteFrmDB overwrite the backing field with the evScrId event value, so a
    ''' value set through this property does not survive those calls.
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

    ''' <summary>
    ''' Parses strXML into the field ColnEntVar and into DS, then copies the common event values
    ''' into fields and builds strUnqID; callers pass ColnEntVar itself as Coln, the body uses the
    ''' field, and the function value is Nothing.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
            ' Every method that calls FnAssgnEvToStr opens its connection with this string.
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: evUsrId "U1", evMnuId "M5" and evDateTime "12 30" give "U1M512 30", which
            ' the next line turns into "U1M51230".
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

            ' Same values as strCrtdBy and strCrtdDtTime, held in the fields the save and delete
            ' paths read.
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Inserts, approves, updates or rejects one investment record inside a transaction on the
    ''' connection keyed by strUnqID. Status "-1" in slot 0 means the step succeeded and "0" that it
    ''' failed; slot 1 carries dsRtn back as response XML with the outcome message.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        'Try Section Starts
        Try
            Dim strRetValue(2) As String
            Dim strLclMnuId, StrAcctID, Bsnsdt, strTaskName As String
            Dim strdsxml, StrApproveXML As String
            Dim StrRetDet() As String
            Dim strMsgNum As String

            ''UDC update start
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Parses the request a second time into dsRtn, whose TBLCONTROL row supplies the
            ' account id and whose XML is what gets queued and written.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ''UDC update end
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strCrtdDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            ' Acctid serves as record key, as the queue's screen value and as strPKID; TBLCONTROL
            ' must have a row or the resulting exception is rethrown.
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("Acctid")
            StrAcctID = dsRtn.Tables("TBLCONTROL").Rows(0)("Acctid")
            strTblName = dsRtn.Tables(0).TableName
            ' The parent menu is taken from evScrId, replacing whatever the ParentMnuId property
            ' held; the A and R branches pass it on as strLclMnuId, and an empty value skips the
            ' parent-menu queue handling.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strPKID = dsRtn.Tables("TBLCONTROL").Rows(0)( _
                                   "Acctid")
            Bsnsdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strTaskName = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strLclMnuId = _ParentMnuId


            ' The transaction begins before any branch; each branch commits or rolls back by
            ' strUnqID, and the Finally block does so once more and closes the connection.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            tranmode2 = objtxn.FuncBeginTransaction(strUnqID)
            ' NC or GC: queue the new record for authorisation under the parent menu, then insert
            ' it.
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                strdsxml = objTDll.FnDSToXML(dsRtn)
                ''UnAuth New
                If Not _ParentMnuId = "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, Bsnsdt, strdsxml)
                    End If

                End If
                ' For this insert a "-1" status means success: message P006, commit and status
                ' "-1"; anything else gives P020, rollback and "0".
                strLclRet = objdal.FunINT_sInsGOInvests(strdsxml, strUnqID, StrAcctID)
                If strLclRet(0) = "-1" Then
                    strRetValue(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    strRetValue(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                strRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return strRetValue

            ElseIf strOPRTN = "A" Then
                StrApproveXML = objTDll.FnDSToXML(dsRtn)
                StrRetDet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strUsrID, Bsnsdt)
                If StrRetDet(0) = "1" Then
                    ' Here a "-1" from FnApproveGOIInvest leads to E001, rollback and status "0";
                    ' any other result deletes the queue entries, reports P003, commits and
                    ' returns "-1".
                    strLclRet = objdal.FnApproveGOIInvest(strUnqID, StrAcctID, strLclMnuId)
                    If strLclRet(0) = "-1" Then
                        strRetValue(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        strRetValue(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                ElseIf StrRetDet(0) = "2" Then
                    strMsgNum = "P014"
                ElseIf StrRetDet(0) = "3" Then
                    strMsgNum = "P007"
                ElseIf StrRetDet(0) = "4" Then
                    strMsgNum = "V040"
                ElseIf StrRetDet(0) = "5" Then
                    strMsgNum = "P008"
                End If
                ' After code "1" strMsgNum is still Nothing, which VB compares as equal to "", so
                ' this block is skipped; a code outside 1 to 5 also leaves slot 0 unset and adds
                ' no message.
                If strMsgNum <> "" Then
                    strRetValue(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgNum, "Process", objTDll.FNReadResource(strMsgNum, strlang, "MSG"))
                End If
                strRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRetValue

            ElseIf strOPRTN = "MC" Or strOPRTN = "GC" Then
                Dim strdsxl As String
                Dim strXmlUpdFlds As String
                strdsxml = objTDll.FnDSToXML(dsRtn)
                strXmlUpdFlds = objTDll.FnDSToXML(dsRtn)

                ''UnAuth New
                If Not _ParentMnuId = "" Then
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, Bsnsdt, strdsxml)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, Bsnsdt, strdsxml)
                            If Not strLclRet(0) = "-1" Then
                                strdsxl = "0"
                            End If
                        Else
                            strdsxl = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, Bsnsdt, strdsxml)
                        If Not strLclRet(0) = "-1" Then
                            strdsxl = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrAcctID, strUsrID, Bsnsdt, strdsxml)
                    If Not strLclRet(0) = "-1" Then
                        strdsxl = "0"
                    End If
                End If

                ' As in approve, "-1" from FunCUS_sUPDGOInvest gives E001, rollback and "0"; any
                ' other result gives P001, commit and "-1".
                strLclRet = objdal.FunCUS_sUPDGOInvest(strUnqID, strXmlUpdFlds, StrAcctID)
                If strLclRet(0) = "-1" Then
                    strRetValue(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strRetValue(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                strRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRetValue

            ElseIf strOPRTN = "R" Then
                Dim strRejectXML As String
                strRejectXML = objTDll.FnDSToXML(dsRtn)
                ' A "-1" here means failure, as in the approve branch.
                strLclRet = objdal.FnRejectGOIInvest(strUnqID, StrAcctID, strLclMnuId)

                If strLclRet(0) = "-1" Then
                    strRetValue(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strRetValue(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                strRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRetValue
            End If
            ' Any other tag does no database work and returns with slot 0 unset.
            strRetValue(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRetValue
        Catch ex As Exception
            Throw
        Finally
            ' StrCommitFld is not assigned anywhere in this class, so the Else call runs on every
            ' exit, after the branch's own commit or rollback.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function


#Region "Delete"
    ''' <summary>
    ''' Asks the DAL for child-approval errors on the share account in ds and merges them into
    ''' strLclRet; results come back through the ByRef strLclRet, which shadows the class field, and
    ''' the function value is Nothing.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        'Try Section Begins
        Try
            Dim sArrChk(2), StrApproveMsg, StrCheckBOChlDt As String
            Dim dsChildChk As DataSet
            Dim Intloop As Integer

            ' The check date is the evBusnsDt event value, so ColnEntVar must already hold the
            ' current request.
            StrCheckBOChlDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Needs rows in both CUS_tCusMst and CUS_tShrAcctMst; StrBrId and strPrdId are class
            ' fields and keep these values after the call.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")

            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

            Dim strAcctID As String = (ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID"))
            sArrChk = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, StrCheckBOChlDt)

            ' A caller status of "0" means messages already sit in slot 1, so they seed strerrmsg
            ' before the new ones are appended.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If

            dsChildChk = New DataSet
            ' Status "0" from the check means it found errors, returned as XML rows carrying
            ' ERRORNO and VALUE; any other status leaves strLclRet unchanged.
            If sArrChk(0) = "0" Then
                dsChildChk = objTDll.FnXMLToDS(sArrChk(1))
                ' Each row appends one message, the text for ERRORNO with VALUE substituted as its
                ' parameter; two rows give two messages, slot 0 becomes "0" and slot 1 holds both.
                For Intloop = 0 To dsChildChk.Tables(0).Rows.Count - 1
                    strLclRet(0) = sArrChk(0)
                    strerrmsg1 = objTDll.FNReadResource(dsChildChk.Tables(0).Rows(Intloop)("ERRORNO"), strlang, "MSG")
                    StrApproveMsg = clsXMLMessage.FnAssgnMsgParam(dsChildChk.Tables(0).Rows(Intloop)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChildChk.Tables(0).Rows(Intloop)("ERRORNO"), "ERROR", StrApproveMsg)
                    strLclRet(1) = strerrmsg
                Next

            End If

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region


    ''' <summary>
    ''' Loads data for the screen by operation tag: M fetches a record for change, N assigns a new
    ''' account id, U reloads a queued copy and V fetches for approval viewing. Only a connection is
    ''' opened, no transaction.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strAcctID As String

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ''UDC update start
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TBLCONTROL must have a row; its AcctID keys the M and V lookups.
            strAcctID = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID")
            ''UDC update end
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                Dim lclstret(2) As String
                Dim strCmpltMod As String
                Dim BnsDate As String
                BnsDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' A "-1" from FnWherForModGOIInvest allows the fetch; any other value returns V194
                ' with status "0".
                strCmpltMod = objdal.FnWherForModGOIInvest(strUnqID, strAcctID)
                If strCmpltMod = "-1" Then
                    StrRet = objdal.FuncUPD_selGOInvests(strUnqID, strAcctID, AllowOverride)
                    If StrRet(0) = "-1" Then
                        Dim dsuds As New DataSet
                        Dim dsFund As New DataSet
                        Dim dsAPD As New DataSet
                        ' Each value copied below comes from the first row of the first table of
                        ' the fetched XML.
                        dsAPD = objTDll.FnXMLToDS(StrRet(1))
                        Dim drnewrow As DataRow
                        ' The values go into ds, the copy parsed by FnAssgnEvToStr, and this
                        ' branch returns ds rather than dsRtn; ds's TBLCONTROL must already have
                        ' all these columns.
                        drnewrow = ds.Tables("TBLCONTROL").Rows(0)
                        drnewrow("NameSecurity") = dsAPD.Tables(0).Rows(0)("NameSecurity")
                        drnewrow("DateIssue") = dsAPD.Tables(0).Rows(0)("DateIssue")
                        drnewrow("DatePurchase") = dsAPD.Tables(0).Rows(0)("DatePurchase")
                        drnewrow("DateMaturity") = dsAPD.Tables(0).Rows(0)("DateMaturity")
                        drnewrow("NoUnits") = dsAPD.Tables(0).Rows(0)("NoUnits")
                        drnewrow("FaceValue") = dsAPD.Tables(0).Rows(0)("FaceValue")
                        drnewrow("CostPrice") = dsAPD.Tables(0).Rows(0)("CostPrice")
                        drnewrow("PurchasePrice") = dsAPD.Tables(0).Rows(0)("PurchasePrice")
                        drnewrow("AmountInvestment") = dsAPD.Tables(0).Rows(0)("AmountInvestment")
                        drnewrow("Investcat") = dsAPD.Tables(0).Rows(0)("Investcat")
                        drnewrow("PremiumAMT") = dsAPD.Tables(0).Rows(0)("PremiumAMT")
                        drnewrow("BookValue") = dsAPD.Tables(0).Rows(0)("BookValue")
                        drnewrow("AccruedINT") = dsAPD.Tables(0).Rows(0)("AccruedINT")
                        drnewrow("CredAMT") = dsAPD.Tables(0).Rows(0)("CredAMT")
                        drnewrow("AcctIntbal") = dsAPD.Tables(0).Rows(0)("AcctIntbal")
                        drnewrow("Journalvoc") = dsAPD.Tables(0).Rows(0)("Journalvoc")
                        drnewrow("Interestmod") = dsAPD.Tables(0).Rows(0)("Interestmod")
                        drnewrow = Nothing
                    End If
                    ' The status returned here comes from the fetch above. Any result other than
                    ' "-1" turns into status "1" with message V017.
                    If Not StrRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V194", "VALIDATION", objTDll.FNReadResource("V194", strlang, "MSG"))
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If
            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                ' A new record gets the next "GOI" sequence number as its account id, under no
                ' branch.
                dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID") = (FnGetAutoNum(strUnqID, "GOI"))

                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                'Check whether the record is there in the UnAuth table and inv. authorised
                Dim strPKID As String
                Dim StrArr() As String
                ' The queue key comes from HDU_PK_ID in TBLCONTROLDEF, not from the account id.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                StrArr = objuna.FnGETUnAuth(strUnqID, strPKID)
                If StrArr(0) = "-1" Then
                    ' The store returns XML whose first table's first cell is itself the saved
                    ' screen XML, so it is parsed twice and dsRtn becomes that saved dataset,
                    ' including its TBLCONTROL.
                    dsRtn = objTDll.FnXMLToDS(StrArr(1))
                    dsRtn = objTDll.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                    StrRet(0) = "-1"
                Else
                    ' Any other status gives V017 and status "0".
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"))
                    StrRet(0) = "0"
                End If
            ElseIf strOPRTN = "V" Then
                Dim dsValnew As New DataSet
                Dim dsVal As New DataSet
                Dim dsuds As New DataSet
                Dim dsFund As New DataSet
                Dim dsds As New DataSet
                Dim strViewXml As String
                ' Only "-1" from FnWherApprViewGOIInvest leads to the fetch; "0" and any other
                ' value take the Else branch with P019 and status "0".
                strViewXml = objdal.FnWherApprViewGOIInvest(strUnqID, strAcctID)
                If strViewXml = "0" Then
                    strLclRet(0) = "0"
                End If
                If strViewXml = "-1" Then
                    StrRet = objdal.FuncUPD_selGOInvests(strUnqID, strAcctID, AllowOverride)
                    ' If the fetch status is not "-1", or its Table has no rows, StrRet keeps the
                    ' fetch result and goes back as is, with dsRtn unchanged.
                    If StrRet(0) = "-1" Then
                        Dim DSU As New DataSet
                        Dim dsds1 As New DataSet
                        dsds = objTDll.FnXMLToDS(StrRet(1))
                        Dim dsucnew As New DataSet
                        dsucnew = objTDll.FnXMLToDS(StrRet(1))
                        If dsds.Tables.Contains("Table") Then
                            If dsds.Tables("Table").Rows.Count > 0 Then
                                ' dsucnew and dsds are parsed from the same XML, so all these
                                ' fields come from one row.
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NameSecurity") = dsucnew.Tables("table").Rows(0)("NameSecurity")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DateIssue") = dsucnew.Tables("table").Rows(0)("DateIssue")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DatePurchase") = dsds.Tables(0).Rows(0)("DatePurchase")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("DateMaturity") = dsds.Tables(0).Rows(0)("DateMaturity")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("NoUnits") = dsds.Tables(0).Rows(0)("NoUnits")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("FaceValue") = dsds.Tables(0).Rows(0)("FaceValue")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("CostPrice") = dsds.Tables(0).Rows(0)("CostPrice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PurchasePrice") = dsds.Tables(0).Rows(0)("PurchasePrice")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AmountInvestment") = dsds.Tables(0).Rows(0)("AmountInvestment")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Investcat") = dsds.Tables(0).Rows(0)("Investcat")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("PremiumAMT") = dsds.Tables(0).Rows(0)("PremiumAMT")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("BookValue") = dsds.Tables(0).Rows(0)("BookValue")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AccruedINT") = dsds.Tables(0).Rows(0)("AccruedINT")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("CredAMT") = dsds.Tables(0).Rows(0)("CredAMT")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("AcctIntbal") = dsds.Tables(0).Rows(0)("AcctIntbal")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Journalvoc") = dsds.Tables(0).Rows(0)("Journalvoc")
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Interestmod") = dsds.Tables(0).Rows(0)("Interestmod")
                                StrRet(0) = "-1"
                                If StrRetLcl(0) = "-1" Then
                                    dsRtn = objTDll.FnXMLToDS(StrRetLcl(1))
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else
                        End If
                    End If
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))
                End If
            End If
            ' Marks the response with task ChkLstBoxLoad; the M branch returns before this point
            ' and does not carry the mark.
            objBSyGen.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' Runs on every path, including the early returns of the M branch.
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function

#Region "DB Fetch2"

#End Region

    ''' <summary>
    ''' Deletes the record named by TBLCONTROL's AcctID and, on success, its queue entries; it sets
    ''' its own event fields instead of calling FnAssgnEvToStr.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ''Try Section Begin
        Try
            Dim strLclMnuId, strAcctId, strLogDt, strDateTime, strDelAcctID As String
            Dim strRetVal(2) As String
            Dim sTableName As String

            ''UDC Update Start
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDateTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strAcctId = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID") ''UDC Update

            strDelAcctID = dsRtn.Tables("TBLCONTROL").Rows(0)("AcctID")  ''UDC update
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Unlike FnAssgnEvToStr this key keeps spaces: "U1", "M5" and "12 30" give "U1M512
            ' 30".
            strUnqID = strUsrID + StrMnuId + strDateTime
            strconn = objBConfg.GetCnStr
            ' As in FnSetToDB, the parent menu comes from evScrId and is passed to the delete.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strLclMnuId = _ParentMnuId

            ''UDC update end
            objtxn.FuncCreateConnection(strUnqID, strconn)
            sTableName = "INT_tAcctMst"
            ' strAcctId is overwritten from the first table of dsRtn and feeds only the queue
            ' cleanup; the delete itself uses strDelAcctID from TBLCONTROL.
            strAcctId = dsRtn.Tables(0).Rows(0)("AcctID")
            strAcctId = dsRtn.Tables(0).Rows(0)("AcctID")
            strLclRet = objdal.FnDeleteGOIInvest(strUnqID, strDelAcctID, strLclMnuId)
            ' A "-1" gives E001 and rollback, otherwise queue cleanup, P002 and commit; slot 0 is
            ' "-1" in both cases, so only the message tells them apart.
            If strLclRet(0) = "-1" Then
                strRetVal(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strAcctId, strlang)
                strRetVal(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRetVal
        Catch Ex As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
        ''Try Section End
    End Function

#Region "DB Fetch NC"

#End Region

    ''' <summary>
    ''' Looks up a description by the strSellerCode field and copies its SellerCode into DSellerCode
    ''' on the first row of FAM_tMasterCreation; the column is added only when the lookup status is
    ''' "-1".
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try

            Dim strRet() As String
            Dim dsRet As DataSet = New DataSet

            strRet = objdal.FnGetDesc(strUnqID, strSellerCode)
            If strRet(0) = "-1" Then
                dsRet = objTheDll.FnXMLToDS(strRet(1))
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If
            ds.Tables("FAM_tMasterCreation").Rows(0)("DSellerCode") = dsRet.Tables(0).Rows(0)("SellerCode")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for strPurpose as XML from clsWELNONO's FnRtnListItem, on a connection
    ''' opened under strUnqID; the names collection and values collection are matched by position.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        'Start of Try Block
        Try
            Dim colnsbvar As Collection
            Dim coln As New Collection
            colnsbvar = New Collection
            Dim Dsbtvar As New DataSet

            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)


            ' For LCharge the product id is the only parameter: a DBNull PrdID or an empty
            ' CUS_tShrAcctMst gives "Manual", and when the column is missing strPrdId keeps its
            ' earlier value.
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

                ' Example: with PrdID "P1" the call gets names {"@P_PrdID"} and values {"P1"};
                ' other purposes send both collections empty.
                coln.Add("@P_PrdID", Nothing, Nothing, Nothing)
                colnsbvar.Add(strPrdId, Nothing, Nothing, Nothing)

            End If

            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colnsbvar, coln)

            ' Assigning to the function name sets the return value, which the next line returns.
            FnRtnListItem = objTDll.FnDSToXML(DsObj)

            Return FnRtnListItem
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
        'End of Try Block
    End Function

    ''' <summary>
    ''' Handles a change in the control named by ctrlname: it validates the value, fills dependent
    ''' fields and rebuilds the TBLOMTASK rows that tell the UI which controls to enable, show or
    ''' hide. The response is strLclRet with status in slot 0 and dsRtn's XML in slot 1.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim StrArrLcl(2) As String
            Dim dsRtnSelChk As DataSet
            Dim dsPrd As New DataSet
            ' Starts as success; only a failed constitution or product lookup sets it to "0".
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Row 0 of CUS_tShrAcctMst and CUS_tCusMst is read for every control, so the request
            ' must carry both tables with a row.
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
            Dim objcnstcode As Object
            objcnstcode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Dim StrChk As String
            ' objcnstcode is an Object, so the comparison with "" is late bound.
            If objcnstcode <> "" And ctrlname = "TXTConstCode" Then
                strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, objcnstcode)
                If strLclRet(0) = "-1" Then
                    dsPrd = objTDll.FnXMLToDS(strLclRet(1))
                    ' Constitution type "Individual" gives "I"; every other type gives "O", which
                    ' hides the personal-detail controls in Fntask.
                    If dsPrd.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        StrChk = "I"
                    Else
                        StrChk = "O"
                    End If
                    ' ConstypeHdn keeps the type on the screen so a later TXTPrdID event can
                    ' choose "I" or "O" without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsPrd.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run first because it drops and recreates TBLOMTASK, which
                    ' would erase rows Fntask had added; when CustomerType is neither value the
                    ' table is not rebuilt and Fntask appends to the one the request brought.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")

                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", StrChk)
                Else
                    ' Invalid code: V002 with the ConstCode caption from _ScrXmlCaption
                    ' substituted as its parameter, and status "0".
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgID = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID)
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
                ' A customer-type change always treats the constitution as individual.
                Fntask(dsRtn, "", "I")
            End If

            If Not strPrdId = "" And ctrlname = "TXTPrdID" Then
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                If strLclRet(0) = "-1" Then
                    dsRtnSelChk = New DataSet
                    dsRtnSelChk = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")))
                    If dsRtnSelChk.Tables.Count > 0 Then
                        ' The product's HasRepatriate and PrdShrtDesc fill WhetherRepatriate and
                        ' ShrType before FntaskMember reads WhetherRepatriate.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dsRtnSelChk.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dsRtnSelChk.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            StrChk = "I"
                        Else
                            StrChk = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")

                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", StrChk)
                    End If
                    ' The fetched charge ids replace ChargeId in row 0 of CUS_tAcctCharges, which
                    ' is cleared first.
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    ' strChargeID(0) is a string; comparing it with the number -1 converts it, so
                    ' "-1" matches.
                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                            ' The charge ids replace the ChargeId value, joined by "|" with none
                            ' after the last. Example: rows C1, C2 and C3 give "C1|C2|C3".
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dradd("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dradd = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                dradd("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If
                        Next
                    End If
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strMsgID = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgID)
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' Slot 1 is replaced by the full response XML, which carries the messages set above.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet

        Catch ex As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Appends one TBLOMTASK row per control through FnTaskGroup, always as a new row; the table
    ''' must already exist with its columns, as FntaskMember leaves it. The DataSet is changed in
    ''' place and the function value is Nothing.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim IsNewDataRow As Boolean = False

            ' U and H are both handled as read-only; AM also adds TXTConstCode and TXTPrdID as
            ' enabled, visible and read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If

            ' Flags run ENABLE, VISIBLE, READONLY, ROWHIDE, CLEARCTL. Editable with "I": enabled
            ' and visible; editable otherwise: hidden with row hidden; read-only with "I": visible
            ' and read-only; read-only otherwise: hidden, read-only, row hidden. Each branch lists
            ' the same seventeen controls.
            If Not strmode = "ReadOnly" Then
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
        Catch Ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and adds rows for the account and repatriation controls by
    ''' customer type and mode; ds must already contain TBLOMTASK, since Remove throws an
    ''' ArgumentException when it is missing.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim IsNewDataRow As Boolean = False
            Dim dc As DataColumnCollection
            Dim dr As DataRow

            ds.Tables.Remove("TBLOMTASK")
            ' The new table starts with one blank row; the first FnTaskGroup call here passes
            ' IsNewDataRow True, computes index 1, adds a row and writes there, so row 0 stays
            ' blank and control rows start at 1.
            ds.Tables.Add("TBLOMTASK")
            dr = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            dc = ds.Tables("TBLOMTASK").Columns
            ' All columns are strings and match the names FnTaskGroup writes.
            With dc
                .Add("CTLID", Type.GetType("System.String"))
                'CTLID -The control id in UI to set the task on
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With

            Dim CusTyp As String

            CusTyp = ""
            ' Mem maps to ShowMemDet and NonMem to HideMemDet; any other value adds no control
            ' rows, leaving only the blank row.
            If strCusType = "Mem" Then
                CusTyp = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                CusTyp = "HideMemDet"
            Else
                CusTyp = ""
            End If
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            If CusTyp = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' WhetherRepatriate "Yes" shows the landing and repatriation controls; any
                    ' other value hides them together with their rows.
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
                    ' Editable mode sets the same controls as the read-only branch above, but
                    ' enabled.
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
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    End If
                End If
            ElseIf CusTyp = "HideMemDet" Then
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

        Catch Ex As Exception
            Throw
        End Try


    End Function

    'properties
    Public Property ScrXmlSchema() As String
        Get
            Return (_ScrXmlSchema)
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        Get
            Return (_ScrXmlCaption)
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next value of the sequence named Purpose, read from the Value column of the
    ''' first row of the returned XML. A sequence with no current value is initialised first and its
    ''' value taken with prefix and suffix; an existing one is advanced with strlocation in that
    ''' argument place, without prefix or suffix.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            ''Seq Gen.
            ''''Remember the below code should be called once per transaction in
            ''''the transaction class for the specific purpose
            'Sequence Creation
            Dim strval, strval1 As String
            With objseq
                strval = .GetCurrentValue(strUnqID, Purpose)
                If strval = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strval1 = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    Return (objTDll.FnXMLToDS(strval1)).Tables(0).Rows(0)("Value")
                Else
                    strval1 = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return (objTDll.FnXMLToDS(strval1)).Tables(0).Rows(0)("Value")
                End If
            End With
            ''Seq Gen.
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow True it targets the row after
    ''' the last, adding it when needed; with False it overwrites the last row, and on an empty
    ''' table that index is -1, which Rows does not accept. Example: FnTaskGroup(ds, "X", "y", "n",
    ''' , , , , True) on two rows adds row 2 with CTLID X, ENABLE y, VISIBLE n and the rest "".
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

        Try
            Dim dr As DataRow
            Dim rowno As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                rowno = rowno + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= rowno Then 'if row not there then add a new row
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(rowno)("CTLID") = CtlID
            ' A Char left out holds Chr(0), the value Nothing converts to, so this test tells a
            ' supplied flag from a missing one.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowno)("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowno)("ENABLE") = ""
            End If

            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowno)("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowno)("VISIBLE") = ""
            End If

            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowno)("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowno)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowno)("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowno)("ROWHIDE") = ""
            End If

            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowno)("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowno)("CLEARCTL") = ""
            End If

            ' For a String, VB treats "" as equal to Nothing, so an empty focus id is also stored
            ' as "".
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rowno)("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(rowno)("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value for strPurpose in branch strBrID and passes it back through
    ''' SetNextValue; if that result's Changed column is not "0", its Value is returned instead.
    ''' Returns Nothing when the first XML has no table or no row.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dsaut As DataSet = New DataSet
        Dim dsTest As DataSet = New DataSet
        Try
            Dim strval1 As String
            With objseq
                dsaut = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dsaut.Tables.Count > 0 Then
                    If dsaut.Tables(0).Rows.Count > 0 Then
                        strval1 = dsaut.Tables(0).Rows(0)("Value")
                        dsTest = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strval1, strPurpose, "", strBrID))
                        If dsTest.Tables(0).Rows(0)("Changed") <> "0" Then
                            strval1 = dsTest.Tables(0).Rows(0)("Value")
                        End If
                        Return strval1
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Only reads the next number without SetNextValue, under no branch, where the save takes it. It
    ''' returns Nothing when no row comes back.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Dim dsaut As DataSet = New DataSet
        Dim dsTest As DataSet = New DataSet
        Try
            Dim strval1 As String
            With objseq
                dsaut = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""))
                If dsaut.Tables(0).Rows.Count > 0 Then
                    strval1 = dsaut.Tables(0).Rows(0)("Value")
                    Return strval1
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Stamps audit and approval columns onto the ITEMDET table of the XML strAddsXml and returns
    ''' it in attribute form; the values depend on Oprtn and, for NC, GC and A, on whether
    ''' FnChkApprv returns "0" for StrMnuId. ITEMDET must exist in the parsed XML.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsAdd As DataSet = New DataSet
            Dim dtaddTmp As DataTable = New DataTable
            Dim strret(2), dsAddSXML As String
            dsAdd = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strret = objuna.FnChkApprv(strUnqID, StrMnuId)
                ' Status "0" marks the entry as approved automatically, with approver "Auto" and
                ' date AccessdDt; otherwise it is left pending with APPROVE N and SENDTOEDIT Y.
                If strret(0) = "0" Then
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsAdd, "LSTAPPRVDBY", "", "ITEMDET") 'to be passed at approval time
                    FnAssignToDS(dsAdd, "LSTAPPRVDDT", "", "ITEMDET") 'to be passed at approval time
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
                strret = objuna.FnChkApprv(strUnqID, StrMnuId)
                ' At approval APPROVE is Y either way; only the "0" case also writes approver
                ' "Auto" and the date.
                If strret(0) = "0" Then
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
            ' Creator and date are written for every tag, including tags not tested above.
            FnAssignToDS(dsAdd, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdd, "CRTDDT", AccessdDt, "ITEMDET")

            dsAddSXML = objTDll.FnXMLInAttrFrmt(dsAdd)
            Return dsAddSXML
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' TblNumber is a String, so Tables(TblNumber) finds a table by name and the default "0" names
    ''' a table called "0", not the first table. A new column gets ItmVal in every row; an existing
    ''' column gets it only in row inti. An empty ItmVal writes nothing, so a new column stays
    ''' DBNull.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intLoop As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intLoop = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not (ItmVal = "") Then
                        DSet.Tables(TblNumber).Rows(intLoop)(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not (ItmVal = "") Then
                    DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column to the first table and sets it on the first row; Columns.Add throws
    ''' DuplicateNameException when the column already exists.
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
    ''' Like FnAssignToDS, but the value goes to every row whether or not the column existed; an
    ''' empty value leaves all rows unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim int As Integer
        Dim colExists As Boolean = False
        Try

            ' Looks for the column by comparing each column name with the given name.
            For int = 0 To DSet.Tables(StrTblNum).Columns.Count() - 1
                If DSet.Tables(StrTblNum).Columns(int).ColumnName = strItmName Then
                    colExists = True
                    Exit For
                End If
            Next
            If Not colExists Then DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            For int = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not (strItmVal = "") Then
                    DSet.Tables(StrTblNum).Rows(int)(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function

End Class

End Namespace
