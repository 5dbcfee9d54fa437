' Server side of a screen: it turns an XML request from the client into DataSets, runs the
' surrender calculation, pay posting, draft saving, approval, rejection, deletion, list lookups
' and field-state rules against data-access objects, and answers with XML. Almost every public
' entry point first calls FnAssgnEvToStr. That call parses the request into the shared ColnEntVar
' collection and sets the user, menu, language, operation tag, connection string and strUnqID key,
' and later steps read those fields. strUnqID names the connection and transaction that objtxn
' holds, and each database method opens it and closes it again before returning. Commit or
' rollback follows StrCommitFld. Most methods return a string array with a status code in element
' 0 and the reply XML in element 1. Field-state changes go back to the client as rows of a
' TBLOMTASK table, built by FntaskMember, Fntask and FnTaskGroup.
Option Strict Off
Imports System.Xml
Imports System.Math
Imports System.Enum
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace OM_CustInfo

    ''' <summary>
    ''' One instance keeps state between calls. Fields set by one method, such as strUnqID, strconn,
    ''' strScrMnVal, StrDispFld, strPrdId and the StrRet and strLclRet arrays, are read by others.
    ''' Two calls running at once on the same instance would overwrite each other's values.
    ''' </summary>
    Public Class OM_SurrenderLev
#Region " Global declaration "
        'Configuration 
        Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config

        'Back End Components
        Private objBL As New WELNONO.BL_CustInfo.clsBL_CustomerMaster
        ''' <summary>
        ''' Draft store: FnSetToDB inserts a draft for the "NF" tag and updates one for the "GF"
        ''' tag.
        ''' </summary>
        Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Main data-access object: surrender calculation, pay posting and fetch, customer master
        ''' update and delete, constitution and product lookups, child-record checks. Its
        ''' ScrXmlSchema is set before the approval update.
        ''' </summary>
        Private objdal As New WELNONO.DAL_CustInfo.clsDAL_SurrenderLev
        Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Parses request XML into ColnEntVar and a DataSet (FuncGetXMLString), appends coded
        ''' messages to the running message XML (FuncAppendMessage), and builds the reply XML from
        ''' ColnEntVar, a DataSet and the messages (FuncSetXMLString).
        ''' </summary>
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Connection and transaction manager keyed by strUnqID; create, begin, commit, rollback
        ''' and close are all called with that key, so the key must be set before any of them.
        ''' </summary>
        Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; each of them
        ''' passes the caller's strUnqID.
        ''' </summary>
        Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Handles unauthorised records: approve, reject, delete and the approval-required check
        ''' that FnAssignAddsToDS uses to decide the approval columns.
        ''' </summary>
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Saves the address rows that the approval branch of FnSetToDB builds from the TBLCONTROL
        ''' address XML.
        ''' </summary>
        Private objadd As New DAL_Address
        ''' <summary>
        ''' Filled by FuncGetXMLString from the request, read with FnRtnEntColValue, changed with
        ''' FnChngEntColValues, and written back into every reply by FuncSetXMLString. It is shared
        ''' by every method in this class.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        Private strScrChangXML, _ScrXmlCaption, _ParentScrId As String 'Private variables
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
        ''' Commit flag: "-1" means commit and "0" means roll back. FnSetToDB and FnDeleteFrmDB set
        ''' it to "-1" at the start, and once a step sets it to "0" nothing later in those methods
        ''' sets it back.
        ''' </summary>
        Dim StrCommitFld As String
        Dim stradd As String
        Dim strCrtdDtTime As String
        Dim strerrmsg As String
        Dim strlang As String
        Dim strTblName As String
        ''' <summary>
        ''' Operation tag read from evOprtnTag. FnSetToDB and FnFetchFrmDB branch on it ("E", "MC",
        ''' "NF", "GF", "A", "R", "V"), and FnSetToDB passes it on to the DAL update and to
        ''' FnAssignAddsToDS.
        ''' </summary>
        Dim strOPRTN As String
        ''' <summary>
        ''' Key for the connection and transaction in objtxn, built by FnAssgnEvToStr from user,
        ''' menu and date-time values with spaces removed.
        ''' </summary>
        Dim strUnqID As String
        ''' <summary>
        ''' Screen key passed to the draft and unauthorised-record calls. FnFetchFrmDB sets it to
        ''' EmpNo and FnDeleteFrmDB to "BrId|CusID"; other methods use whatever value the last of
        ''' those calls left.
        ''' </summary>
        Dim strScrMnVal As String
        Dim strMsgID As String
        Dim StrFldNm As String
        Dim StrtblNm As String 'Var to store the table name
        Dim mode As String
        Dim strconn As String
        Dim strPrdId As String
        Dim StrDispFld As String
        Dim strCusId As String
        Dim StrMsgParam As String
        Dim strscreenxml As String
        Dim StrOprBrId As String
        ''' <summary>
        ''' "Y" while FnSetToDB has a transaction open, "N" after commit or rollback. Its Finally
        ''' rolls back when it is still "Y", which happens only when an exception leaves a branch
        ''' early.
        ''' </summary>
        Dim strtxnflag As String
        Dim strScrID As String
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean

        'dataset declaration
        Dim dsRtn As New DataSet
        'Var to store the records got from DB.		
        Dim dsBy As New DataSet
        'Var to store the values while saving.
        Dim ds As New DataSet
        Dim DsSel As New DataSet
        Dim dss As New DataSet
        Dim dsdraft As New DataSet
        Dim dsChrgTmp As New DataSet
        Dim dsnew As New DataSet 'Var to store the added row
        Dim DsObj As New DataSet   'Dataset to receive object parameter
        Dim dsAddRef As New DataSet
        Dim dsAdd As New DataSet 'for address grid
        Dim dsDesc As New DataSet 'for description business purpose grid
        Dim dssnew As New DataSet 'Dataset for un authorised modifications
        Dim dssupd As New DataSet
        Dim dsreturn As New DataSet
        Dim DRW As DataRow
        Dim dradd As DataRow
        'Array Declaration
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String
        Dim strChargeID(2) As String
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        Dim strLclRet(2) As String
        Dim strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        Dim inti As Integer
        Dim IntVald As Integer
#End Region

#Region "FnInitPage"

        ''' <summary>
        ''' To initiate the screen
        ''' </summary>
        ''' <param name="strXml"></param>
        ''' <param name="AllowOverride"></param>
        ''' <returns>ErrorCode & ErrorXmlString</returns>
        ''' <remarks></remarks>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Parses the request twice: first through FnAssgnEvToStr into a local DataSet, which
            ' also sets the event fields, then into dsRtn, which the reply is built from. It
            ' returns "-1" with that reply.
            Try
                'declaration
                Dim dsInitPage As New DataSet
                Dim strRet(2) As String
                dsInitPage.DataSetName = "DETAIL"

                ' Must run first because it sets strconn and strUnqID, which the connection calls
                ' below use.
                FnAssgnEvToStr(strXml, ColnEntVar, dsInitPage)

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' The connection is opened under strUnqID and closed straight away; nothing is
                ' read or written in between.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncCloseConnection(strUnqID)
                'Successful return
                strRet(0) = "-1"
                strRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRet
            Catch
                Throw
            End Try
        End Function

#End Region

#Region "Check Validation"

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

        ''' <summary>
        ''' Shared first step for the request handlers. It parses the XML into DS and ColnEntVar,
        ''' then copies the connection string and the event values (menu, user, date-time, language,
        ''' operation tag, branch, screen) into fields that later steps read. It returns nothing;
        ''' every effect is on fields and on DS.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)

            Dim StrMsgParam As String
            Try
                ' DS is ByRef, so the caller's DataSet variable receives the parsed tables.
                ' ColnEntVar, the field, is what gets filled.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The key joins user, menu and date-time, and spaces are then removed. Example:
                ' user "usr1", menu "MN7" and date-time "10 30" give "usr1MN710 30", then
                ' "usr1MN71030". Two requests with the same three values get the same key.
                strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Dim objException As Exception = ex
                Throw
            End Try
        End Function

#End Region

#Region "FnCheckValidation"

        ''' <summary>
        ''' checking Validation
        ''' </summary>
        ''' <param name="StrbrID"></param>
        ''' <param name="StrMnth"></param>
        ''' <param name="StrYr"></param>
        ''' <param name="StrDate"></param>
        ''' <returns></returns>
        ''' <remarks></remarks> 
        Public Function FnCheckValidation(ByVal StrbrID As String, ByVal StrMnth As String,
                      ByVal StrYr As String, ByVal StrDate As String) As String()
            ' Does not parse a request, so it depends on strUnqID and strconn left by an earlier
            ' call on this instance. The connection is closed in Finally even when FnChkAcctID
            ' throws, and the DAL result array is returned as it is.
            Dim dsValidate As New DataSet()
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Try
                ' The result is kept in the shared strLclRet field, so the array returned here is
                ' the same one later methods overwrite.
                strLclRet = objdal.FnChkAcctID(strUnqID, StrMnth, StrYr, StrbrID, StrDate)
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
            Return strLclRet
        End Function

#End Region


#Region "FnSetToDB"

        ''' <summary>
        ''' Posts the pay bill for the branch, month, year and as-on date given in TBLCONTROL,
        ''' recorded as modified by the requesting user. It returns the reply XML in element 1, with
        ''' the outcome shown by the appended message.
        ''' </summary>
        Public Function FnPayPosting(ByVal strXml As String, ByVal AllowOverride As String) As String()
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim StrMsgParam As String
            ' Reads TBLCONTROL row 0 before any connection is opened, so a missing table, row or
            ' column throws without touching the database.
            Dim StrBrId As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchID")
            Dim StrAcctId As String
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            Dim stryear As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
            Dim strmonth As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
            Dim StrAsondt As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AsonDate")
            Dim StrMod As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Try
            ' Runs inside the Try so that the Finally closes the connection when posting throws;
            ' no transaction is begun here.
            strLclRet = objdal.FnPayBillPost(strUnqID, StrBrId, strmonth, stryear, StrAsondt, StrMod)
            ' Chooses the message: V328 when posting returns "-1", V329 for any other result.
            ' Element 0 is "-1" on both paths, so the caller reads the message code to learn the
            ' outcome.
            If strLclRet(0) = "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V328", "PROCESS", objTDll.FNReadResource("V328", strlang, "MSG"), "")
                strLclRet(1) = strerrmsg
                strLclRet(0) = "-1"
            Else
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V329", "PROCESS", objTDll.FNReadResource("V329", strlang, "MSG"), "")
                strLclRet(1) = strerrmsg
                strLclRet(0) = "-1"
            End If
            ' Replaces the bare message text stored above with the full reply XML, which carries
            ' the message inside it.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
            Return strLclRet
        End Function
        ''' <summary>
        ''' To set SurrendesLev
        ''' </summary>
        ''' <param name="strXml"></param>
        ''' <returns>String</returns>
        ''' <remarks></remarks>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            ' Saves or processes the screen according to strOPRTN. "E" calculates the surrender,
            ' "MC" echoes the screen, "NF" and "GF" save a draft, "A" approves the pending record
            ' and its addresses, and "R" rejects it. Every branch that begins a transaction ends
            ' it by commit or rollback according to StrCommitFld, and the Finally rolls back any
            ' transaction left open by an exception.
            Dim strAcctId As String
            Dim intYear As Int16
            Dim strMonth As String
            Dim strSurDt As String
            Dim intSurYrFrom As Int16
            Dim intSurYrTo As Int16
            Dim intnoofDays As Int16
            Dim dsload As New DataSet
            Dim dsDet As New DataSet
            Dim strGroup As String
            Dim strMode As String
            Dim strChecksum As String = "0"
            Dim strCusId As String
            Dim i As Int32
            Dim j As Integer
            Dim dblLtaAmt As Double
            Dim strConstCode As String
            Dim strConstType As String
            Dim dsConst As New DataSet
            Dim strStatusTable As String
            Dim strReference As String
            Dim dsdes As DataSet, strDes As String
            Dim strAdd As String
            Dim dsphn As DataSet, strPhn As String
            Dim StrProvisRef As String
            Dim strStatusCd As String
            Dim k As Integer

            Try
                '*************** Getting the values form XML ***************'

                StrCommitFld = "-1"

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' The primary-key column name for the function table; the "GF" branch passes it to
                ' FnUpdateDraft.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") 'Get the primary key column for the function table
                strTblName = dsRtn.Tables(0).TableName
                ' The employee number is used as the customer id for the calculation; the approval
                ' branch later replaces strCusId with CusId from the first table.
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                StrBrId = CStr(dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchID"))
                ' CShort needs each value to be numeric and within the Int16 range of -32768 to
                ' 32767; a value such as "40000" raises OverflowException and a blank or text
                ' value raises InvalidCastException, both before the connection opens.
                intnoofDays = CShort(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SurNoofDays"))
                strMonth = CStr(dsRtn.Tables("TBLCONTROL").Rows(0).Item("CalcMonth"))
                intYear = CShort(dsRtn.Tables("TBLCONTROL").Rows(0).Item("CalcYr"))
                strSurDt = CStr(dsRtn.Tables("TBLCONTROL").Rows(0).Item("SurDate"))
                intSurYrFrom = CShort(dsRtn.Tables("TBLCONTROL").Rows(0).Item("BlackYrFrm"))
                intSurYrTo = CShort(dsRtn.Tables("TBLCONTROL").Rows(0).Item("BlockYrTo"))
                strReference = CStr(dsRtn.Tables("TBLCONTROL").Rows(0).Item("Reference"))
                dblLtaAmt = CDbl(dsRtn.Tables("TBLCONTROL").Rows(0).Item("LTAAmt"))
                '*************** Mode of the transaction ***************'

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Calculation only: the result is committed or rolled back at once and the method
                ' returns without reaching the common reply at the end.
                If strOPRTN = "E" Then
                    'Calculate (when clicking a calculate button only calculation will be taking place .
                    ' i.e. no auth. purpose .the  popup screen will be closed when the event is completed ie.,the calculate
                    'charge button is clicke)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    strStatusTable = "1"
                    strStatusCd = "1"

                    ' Passes the number of days, calculation month and year, surrender date,
                    ' block-year range, reference and LTA amount read above, all under the
                    ' strUnqID connection.
                    strLclRet = objdal.FnSurrenderCalc(strCusId, StrBrId, intnoofDays, strMonth, intYear, strSurDt, intSurYrFrom, intSurYrTo,
                    strReference, dblLtaAmt, strUnqID)
                    'Check only for the calculation value
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "0"
                        ' The P020 message is built inline rather than read from resources, so its
                        ' text does not follow strlang.
                        Dim strCalcMsg As String = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Calculated Successfully</MSGVALUE></Process></ERRMSG>"
                        objtxn.FuncCommitTransaction(strUnqID)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strCalcMsg)
                        ' Both outcomes return status "-1"; only the P020 message text,
                        ' "Calculated Successfully" or "Error", tells them apart.
                        StrRet(0) = "-1"
                        Return StrRet
                    Else
                        StrRet(0) = "0"
                        Dim strCalcMsg As String = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Error</MSGVALUE></Process></ERRMSG>"
                        objtxn.FuncRollbackTransaction(strUnqID)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strCalcMsg)
                        StrRet(0) = "-1"
                        Return StrRet
                    End If
                ElseIf strOPRTN = "MC" Then 'Modify After Checking
                    ' Returns the parsed screen with the current messages and changes nothing in
                    ' the database. StrRet(0) is not set on this path, so it keeps the value from
                    ' the previous call on this instance.
                    Dim strScrXml As String = objTDll.FnDSToXML(dsRtn)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ElseIf strOPRTN = "NF" Then 'New - Frame 
                    ' Draft insert runs in its own RepeatableRead transaction; strtxnflag marks it
                    ' open so that an exception before commit is rolled back in Finally.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(dsRtn)
                    ' strScrMnVal and StrDispFld are not set in this method; they hold whatever an
                    ' earlier call on this instance left, or Nothing.
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    ' Any result other than "-1" marks the draft as failed: the E001 message is
                    ' added and status "0" is returned after rollback.
                    If Not (strLclRet(0) = "-1") Then StrCommitFld = "0"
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
                ElseIf strOPRTN = "GF" Then 'Modify - Frame
                    ' Unlike the "NF" branch, this one serialises ds, filled by FnAssgnEvToStr,
                    ' and updates the draft row identified by strPKID.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(ds)
                    strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If Not (strLclRet(0) = "-1") Then StrCommitFld = "0"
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
                    '''''' Authorize the Record ''''''
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") 'Get the primary key column for the function table
                    ' Approval runs in one transaction: customer update, child check, removal of
                    ' unauthorised rows and address save either all commit or all roll back
                    ' through StrCommitFld.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strtxnflag = "Y"
                    ' The code in element 0 chooses the path: "1" apply the pending record, "2"
                    ' P014, "3" P007 with rollback, "4" update child records, "5" P008 with
                    ' rollback. Any other code leaves strMsgID unchanged and commits.
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strAppRet(0) = "1" Then
                        Dim dsapp As New DataSet
                        ' Row 0 of the returned table holds the saved screen XML in column 0 and
                        ' approval values in the other columns.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")

                        ' Rebuilds the saved screen DataSet from column 0; dsnew is the copy that
                        ' is changed and sent to the update, so dsapp itself stays as loaded.
                        dsapp = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        '''' TO ADD THE VALUES IN THE NEW DATASET FOR COMPARING THE VALUES ''''
                        dsnew = dsapp.Copy()

                        ' Starts at column 1 because column 0 is the screen XML itself. Each other
                        ' column, with its name and value, is stamped onto every row of
                        ' CUS_tCusMst through FnAssignToDSApp.
                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "CUS_tCusMst")
                        Next i

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        '''' CODING FOR CHECKING THE VALUES IN DS AND IN NEW DS '''

                        'Detail_GrdXml
                        Dim dstempgrdPAUMbr As New DataSet
                        Dim ObjempgrdPAUMbr As Object
                        ' The detail grid is stored as XML in one cell. It is unpacked, given the
                        ' same approval columns on every row, and written back, only when the cell
                        ' is not empty and the grid has at least one row.
                        ObjempgrdPAUMbr = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                        If ObjempgrdPAUMbr <> "" Then
                            dstempgrdPAUMbr = objTDll.FnXMLToDS(CStr(ObjempgrdPAUMbr), "")
                            If dstempgrdPAUMbr.Tables.Count > 0 Then
                                If dstempgrdPAUMbr.Tables(0).Rows.Count > 0 Then
                                    ' The round trip through element format and back gives a
                                    ' DataSet whose first table can be renamed ITEMDET, the table
                                    ' name FnAssignToDSApp is told to use.
                                    ObjempgrdPAUMbr = objTDll.FnXMLInEltFrmt(dstempgrdPAUMbr)
                                    dstempgrdPAUMbr = objTDll.FnXMLToDS(CStr(ObjempgrdPAUMbr), "")
                                    dstempgrdPAUMbr.Tables(0).TableName = "ITEMDET"

                                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDSApp(dstempgrdPAUMbr, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "ITEMDET")
                                    Next i
                                    ' Stored back in attribute format, the form the cell held
                                    ' before.
                                    dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dstempgrdPAUMbr)
                                End If
                            End If
                        End If
                        'Description_GrdXml
                        Dim dstempgrdDesc As New DataSet
                        Dim ObjempgrdDesc As Object
                        ' Same steps for the description grid, but without the table and row count
                        ' checks used for the detail grid.
                        ObjempgrdDesc = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                        If ObjempgrdDesc <> "" Then
                            dstempgrdDesc = objTDll.FnXMLToDS(CStr(ObjempgrdDesc), "")
                            ObjempgrdDesc = objTDll.FnXMLInEltFrmt(dstempgrdDesc)
                            dstempgrdDesc = objTDll.FnXMLToDS(CStr(ObjempgrdDesc), "")
                            dstempgrdDesc.Tables(0).TableName = "ITEMDET"
                            For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(dstempgrdDesc, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "ITEMDET")
                            Next i
                            dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dstempgrdDesc)
                        End If

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        objdal.ScrXmlSchema = _ScrXmlSchema

                        Dim strStrAcctMst As String = "N"
                        Dim strCusMst As String = "Y"
                        ' From here strCusId is the CusId column of the first table, not the EmpNo
                        ' read at the top.
                        strCusId = dsRtn.Tables(0).Rows(0)("CusId")
                        strReference = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                        ' Looks up the constitution of the pending record. Its ConstType gives the
                        ' one-letter code in the new customer id: "Individual" gives I,
                        ' "Institution" gives N, and any other value gives T.
                        dsConst = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")), "")
                        strConstType = dsConst.Tables(0).Rows(0).Item("ConstType")
                        If strConstType = "Individual" Then
                            strConstCode = "I"
                        ElseIf strConstType = "Institution" Then
                            strConstCode = "N"
                        Else
                            strConstCode = "T"
                        End If
                        ' Left-pads the branch id with zeros to three characters: "" becomes "00",
                        ' "5" becomes "005", "12" becomes "012", and "123" or longer stays as it
                        ' is.
                        If Len(StrBrId) <= 1 Then
                            StrBrId = "00" & StrBrId
                        ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                            StrBrId = "0" & StrBrId
                        End If
                        Dim ShrType As String = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")
                        ' "ASREP" and "ASINST" match in any letter case and give A. "BS" must
                        ' match exactly to give B. Everything else, "bs" included, gives N.
                        If UCase(ShrType) = "ASREP" Or UCase(ShrType) = "ASINST" Then
                            ShrType = "A"
                        ElseIf ShrType = "BS" Then
                            ShrType = "B"
                        Else
                            ShrType = "N"
                        End If
                        Dim CusId As String
                        ' Example: share type "ASREP", branch "5", an Individual constitution,
                        ' checksum "0" (the local default, never changed) and AutoNum "123" give
                        ' "A005I0123".
                        CusId = ShrType & StrBrId & strConstCode & strChecksum & strReference
                        ' When the computed id differs from the stored one, it is written to
                        ' NewCusID and a P010 message naming the new id is added. The caption is
                        ' passed twice, joined by "|", as the message parameters.
                        If strCusId.Trim() <> CusId.Trim() Then
                            dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = CusId.Trim()
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & CusId, "")
                        End If
                        ' Approval stamps are added to the charges table only when at least one
                        ' charge id is selected.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                        If Not SelectedItems = "" Then
                            FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If
                        ' Sends dsnew, the saved screen with approval columns, as reply-format
                        ' XML. The flags "N" and "Y" and the operation tag are passed to the DAL
                        ' update as they stand.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strStrAcctMst, strCusMst, strOPRTN, _ScrXmlCaption)
                        ' Can turn a successful update into failure: when the child check reports
                        ' "0", it sets strLclRet(0) to "0" and puts its messages into
                        ' strLclRet(1).
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If Not strLclRet(0) = "-1" Then StrCommitFld = "0"
                        ' On failure the transaction is rolled back and the method returns at once
                        ' with the DAL messages wrapped in the reply; the strMsgID step below is
                        ' not reached.
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        Else
                            If strLclRet(0) = "-1" Then
                                '''' TO DELETE THE RECORDS AFTER SELECTION IS DONE ''''
                                strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                                If Not strLclRet(0) = "-1" Then StrCommitFld = "0"
                                '''' TO DELETE THE RECORDS ENDS ''''
                            End If
                            ''''''''''''''''''' TO SET THE ADDRESS RECORDS '''''''''''''''''''''''' 
                            If strLclRet(0) = "-1" Then
                                Dim dsTemp As New DataSet
                                dsTemp = dsnew.Copy
                                ' Column 0 of TBLCONTROL holds the address XML; an empty value
                                ' skips the address save.
                                strAdd = dsTemp.Tables("TBLCONTROL").Rows(0).Item(0)
                                If Not strAdd = "" Then
                                    dsAddRef = objTDll.FnXMLToDS(strAdd, "")
                                    strAdd = objTDll.FnXMLInEltFrmt(dsAddRef)
                                    dsAddRef = objTDll.FnXMLToDS(strAdd, "")

                                    ' A one-row ITEMDET table is reused for every address. Its
                                    ' columns are created from the first address, and each later
                                    ' address overwrites those cells.
                                    dsAdd = New DataSet
                                    dsAdd.Tables.Add("ITEMDET")
                                    dradd = dsAdd.Tables("ITEMDET").NewRow()
                                    dsAdd.Tables("ITEMDET").Rows.Add(dradd)

                                    Dim strAdds As String
                                    stradd = ""
                                    For k = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                        For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                            If k = 0 Then dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                            dsAdd.Tables("ITEMDET").Rows(0).Item(j) = dsAddRef.Tables(0).Rows(k).Item(j)
                                        Next
                                        ' Approval columns from dssupd are added only while
                                        ' handling the first address. They stay in dsAdd, so later
                                        ' addresses carry the same values.
                                        If k = 0 Then
                                            For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                                FnAssignToDS(dsAdd, (dssupd.Tables(0).Columns(i).ToString), (dssupd.Tables(0).Rows(0)(i)), "ITEMDET")
                                            Next i
                                        End If
                                        strAdd = objTDll.FnXMLInAttrFrmt(dsAdd)
                                        ' Each address gets its approval, purpose, id, sub-id and
                                        ' audit columns from FnAssignAddsToDS, using purpose
                                        ' "CUS", sub-id "1" and the current operation tag.
                                        strAdds = FnAssignAddsToDS("CUS", strCusId, "1", strAdd, strCrtdDtTime, strCrtdBy, strOPRTN)
                                        stradd = stradd & strAdds
                                    Next
                                    ' Joins the fragments under one root. Example: two fragments
                                    ' "<NewDataSet><ITEMDET a='1'/></NewDataSet>" and
                                    ' "<NewDataSet><ITEMDET a='2'/></NewDataSet>" become
                                    ' "<NewDataSet><ITEMDET a='1'/><ITEMDET a='2'/></NewDataSet>".
                                    stradd = Replace(stradd, "<NewDataSet>", "")
                                    stradd = Replace(stradd, "</NewDataSet>", "")
                                    stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                    ' The addresses are saved in the same transaction, so an
                                    ' address failure rolls back the customer update as well.
                                    StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                    If Not StrAddRet(0) = "-1" Then StrCommitFld = "0"
                                End If

                            End If
                            ''''''''''''''''''' TO SET THE ADDRESS RECORDS END '''''''''''''''''''''''' 
                        End If
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                    ElseIf strAppRet(0) = "2" Then
                        strMsgID = "P014"
                    ElseIf strAppRet(0) = "3" Then
                        strMsgID = "P007"
                        StrCommitFld = "0"
                    ElseIf strAppRet(0) = "4" Then 'child record updation purpose
                        ' Code "4": the child records are checked and updated through the DAL,
                        ' then the same child-approval check runs. On failure the transaction is
                        ' rolled back here, and the common step below rolls back again because
                        ' StrCommitFld is "0".
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If Not strLclRet(0) = "-1" Then StrCommitFld = "0"
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrRet(0) = "0"
                            StrCommitFld = "0"
                        End If
                        ' The pending copy is removed only when the child update succeeded; V040
                        ' is then the message.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If Not strLclRet(0) = "-1" Then StrCommitFld = "0"
                            strMsgID = "V040"
                        End If
                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If

                    ' An empty strMsgID adds no message, so the reply carries only what earlier
                    ' steps appended.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    End If
                    ' Single point where the approval transaction ends for codes other than the
                    ' early failure return.
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "-1"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                    End If

                ElseIf strOPRTN = "R" Then 'Reject
                    ' Rejection also runs in one transaction: the unauthorised record is rejected
                    ' first, then the master is updated with status "R".
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                    strtxnflag = "Y"
                    Dim strRejRet() As String
                    strRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If strRejRet(0) = "-1" Then
                        Dim strStatusMst As String = "R"
                        Dim strStatusTable1 As String = "N"
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _
                        strStatusMst, strStatusTable1, strOPRTN, "")
                        If Not strLclRet(0) = "-1" Then StrCommitFld = "0"
                        If StrCommitFld = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                    Else
                        ' The reject code is passed through as the status, so the caller may
                        ' receive a value other than "-1" or "0".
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
                ' Common reply for the draft, approval and rejection branches, built from dsRtn
                ' and the messages gathered so far.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Dim objException As Exception = ex
                Throw
            Finally
                ' Reached on both normal and exception exits. The rollback runs only when a branch
                ' began a transaction and did not end it; the connection is always closed.
                If strtxnflag = "Y" Then objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

#End Region

#Region "FunCUS_sUPDCusMst"

        ''' <summary>
        ''' Checks child approvals for the branch, product and account of the record in ds, as of
        ''' the business date evBusnsDt. It reports only through the ByRef strLclRet and the
        ''' strerrmsg field: it returns no value, and on a clean check it leaves strLclRet as it
        ''' found it.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()

            Dim dsTemp As DataSet, intch As Integer, inti As Integer
            Dim strAcctId, stridatnow As String
            Dim strLocalRet() As String
            Dim StrMsgParam As String
            Try
                ReDim strLocalRet(2)
                stridatnow = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' Needs CUS_tCusMst with BrID and CUS_tShrAcctMst with PrdID and AcctID in row 0;
                ' it also overwrites the shared StrBrId and strPrdId fields.
                StrBrId = CStr(ds.Tables("CUS_tCusMst").Rows(0).Item("BrID"))
                strPrdId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID"))
                strAcctId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID"))
                strLocalRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctId, stridatnow)
                ' When the caller's result already failed, its messages become the base that the
                ' child errors are appended to.
                If strLclRet(0) = "0" Then strerrmsg = strLclRet(1)
                dsTemp = New DataSet
                ' "0" from the check means the XML lists one row per problem, each with ERRORNO
                ' and VALUE. Each row adds an ERROR message and sets strLclRet(0) to "0"; an empty
                ' list changes nothing.
                If strLocalRet(0) = "0" Then

                    dsTemp = objTDll.FnXMLToDS(strLocalRet(1), "")
                    intch = dsTemp.Tables(0).Rows.Count - 1
                    For inti = 0 To intch Step +1
                        strLclRet(0) = strLocalRet(0)
                        strerrmsg1 = objTDll.FNReadResource(dsTemp.Tables(0).Rows(inti).Item("ERRORNO"), strlang, "MSG")
                        ' VALUE fills the parameters of the resource text for that error number,
                        ' so the message reads in strlang.
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(dsTemp.Tables(0).Rows(inti).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsTemp.Tables(0).Rows(inti).Item("ERRORNO"), "ERROR", StrMsgParam, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch ex As Exception
                Dim objException As Exception = ex
                Throw
            End Try
        End Function

#End Region

#Region "FnFetchFrmDB"

        ''' <summary>
        ''' Getting the pay details of the employee
        ''' </summary>
        ''' <param name="strXml"></param>
        ''' <returns>dsreturn</returns>
        ''' <remarks></remarks>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' For the "V" tag it loads the pay totals for the employee, year and month and writes
            ' them into the TBLCONTROL row. The other tags do nothing here except mark the task
            ' name.
            Try
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                Dim StrMsgParam As String
                ' EmpNo is used both as the customer id for the fetch and as the screen key
                ' (strScrMnVal) that later draft and approval calls read.
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                Dim StrYear As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
                Dim Strmonth As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' "-1" means the XML carries one row of totals; "0" means no data.
                    strLclRet = objdal.FnFetchPayProc(strUnqID, strCusId, StrYear, Strmonth)
                    If strLclRet(0) = "-1" Then
                        Dim dsTotEar As New DataSet
                        Dim dsDete As New DataSet
                        Dim dsToted As New DataSet
                        dsToted = objTDll.FnXMLToDS(strLclRet(1), "")

                        ' The totals go into ds, the copy filled by FnAssgnEvToStr, not dsRtn, and
                        ' the reply below is built from ds. Every listed column must exist in both
                        ' tables or the assignment throws.
                        With ds.Tables("TBLCONTROL").Rows(0)
                            .Item("TotEar") = dsToted.Tables(0).Rows(0).Item("TotEar")
                            .Item("Basic") = dsToted.Tables(0).Rows(0).Item("Basic")
                            .Item("SpPay") = dsToted.Tables(0).Rows(0).Item("SpPay")
                            .Item("HRA") = dsToted.Tables(0).Rows(0).Item("HRA")
                            .Item("DA") = dsToted.Tables(0).Rows(0).Item("DA")
                            .Item("SplAllow") = dsToted.Tables(0).Rows(0).Item("SplAllow")
                            .Item("CCA") = dsToted.Tables(0).Rows(0).Item("CCA")
                            .Item("ConveyAllow") = dsToted.Tables(0).Rows(0).Item("ConveyAllow")
                            .Item("CashAllow") = dsToted.Tables(0).Rows(0).Item("CashAllow")
                            .Item("WashAllow") = dsToted.Tables(0).Rows(0).Item("WashAllow")
                            .Item("DeputAllow") = dsToted.Tables(0).Rows(0).Item("DeputAllow")

                            .Item("TotDedu") = dsToted.Tables(0).Rows(0).Item("TotDedu")
                            .Item("NetPay") = dsToted.Tables(0).Rows(0).Item("NetPay")
                            .Item("FestAdv") = dsToted.Tables(0).Rows(0).Item("FestAdv")
                            .Item("LIC") = dsToted.Tables(0).Rows(0).Item("LIC")
                            .Item("GrpIns") = dsToted.Tables(0).Rows(0).Item("GrpIns")
                            .Item("RecDep") = dsToted.Tables(0).Rows(0).Item("RecDep")
                            .Item("Pf") = dsToted.Tables(0).Rows(0).Item("Pf")

                            .Item("VolPF") = dsToted.Tables(0).Rows(0).Item("VolPF")
                            .Item("SSLPrin") = dsToted.Tables(0).Rows(0).Item("SSLPrin")
                            .Item("SSLInt") = dsToted.Tables(0).Rows(0).Item("SSLInt")
                            .Item("HBA1") = dsToted.Tables(0).Rows(0).Item("HBA1")
                            .Item("HBA2") = dsToted.Tables(0).Rows(0).Item("HBA2")
                            .Item("HBA3") = dsToted.Tables(0).Rows(0).Item("HBA3")
                            .Item("HBA4") = dsToted.Tables(0).Rows(0).Item("HBA4")
                            .Item("HBAInt") = dsToted.Tables(0).Rows(0).Item("HBAInt")
                            .Item("VechAdv") = dsToted.Tables(0).Rows(0).Item("VechAdv")
                            .Item("ScrInt") = dsToted.Tables(0).Rows(0).Item("ScrInt")
                            .Item("Quarters") = dsToted.Tables(0).Rows(0).Item("Quarters")
                            .Item("IncTax") = dsToted.Tables(0).Rows(0).Item("IncTax")
                            .Item("OtherRec") = dsToted.Tables(0).Rows(0).Item("OtherRec")

                        End With
                    End If
                    ' No data is reported as validation message V017 with status "1", not as an
                    ' error.
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    End If
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                ElseIf strOPRTN = "G" Then
                ElseIf strOPRTN = "U" Then
                ElseIf strOPRTN = "H" Then
                ElseIf strOPRTN = "V" Then
                End If
                ' The task name in the reply becomes "ChkLstBoxLoad" before the reply is built
                ' from dsRtn. StrRet(0) is not set here and keeps its previous value.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#Region "FnDeleteFrmDB"

        ''' <summary>
        ''' Deletes a customer master record and its unauthorised copies in one RepeatableRead
        ''' transaction. When the master is in the state that FnCusMstAppChk reports as "-1",
        ''' deletion is refused if child records exist. It returns "-1" after commit and "0" after
        ''' rollback, with the reply XML in element 1.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim sta As Boolean

            Try
                Dim dsData As New DataSet
                Dim strUnaGp As String
                Dim strAppGp As String
                Dim StrMsgParam As String
                Dim strerrmsg1 As String
                Dim strMatchRef As String
                Dim strDealNo As String
                Dim strLocRett As String
                Dim strBOMod, strBOSys, strBOUnaGp, strBOAppGp, strAcctChrgStatus, strAppRet, objAppXML As String
                Dim strLocalRet(2), strRet(2), stradd As String
                Dim strStatus As String
                Dim stradvparm As String
                Dim strChargesId As String
                Dim inti As Integer
                strLocalRet(0) = "-1"
                strRet(0) = "-1"
                strStatus = "-1"


                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                StrBrId = ds.Tables(0).Rows(0).Item("BrId")
                strCusId = ds.Tables(0).Rows(0).Item("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Screen key is branch and customer joined by "|": branch "01" and customer "C9"
                ' give "01|C9". It is also written into TBLCONTROL with the menu id.
                strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
                strTblName = ds.Tables(0).TableName
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = CStr(ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName"))
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ' The serialised screen replaces the request string and is what FnDelCusMst
                ' receives.
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                ' True while the transaction is open. It is set False once commit or rollback
                ' runs, so the Finally rolls back only after an exception.
                sta = True


                strStatus = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
                If strStatus = "-1" Then

                    ' When child records exist, each is reported as a VALIDATION message from its
                    ' ERRORNO and VALUE, and StrCommitFld "0" causes rollback; no delete is
                    ' attempted.
                    strLocalRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                    If Not strLocalRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If  'end of checkchildrexist if
                    If Not strLocalRet(0) = "-1" Then 'Checkchildrexist if
                        dsData = objTDll.FnXMLToDS(strLocalRet(1), "")
                        For IntVald = 0 To dsData.Tables(0).Rows.Count - 1
                            strerrmsg1 = objTDll.FNReadResource(dsData.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(dsData.Tables(0).Rows(IntVald).Item("VALUE"), strerrmsg1)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsData.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", StrMsgParam, "")
                            strLocalRet(0) = "0"
                            strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next 'end of for
                    Else
                        ' Unauthorised copies are removed before the master. When that fails, E001
                        ' is reported with status "1" in strLocalRet, but the returned status is
                        ' "0" from the rollback.
                        strLocalRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If Not strLocalRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If strLocalRet(0) = "-1" Then
                            ' On success P002 is added. On failure the DAL message XML is used as
                            ' the message and the reply is rebuilt around it.
                            strLocalRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If Not strLocalRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                            If strLocalRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                strLocalRet(0) = "-1"
                                strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                strerrmsg = strLocalRet(1)
                                strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            strLocalRet(0) = "1"
                            strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    ' Any other approval status skips the child check and goes straight to
                    ' removing the unauthorised copies and the master.
                    strLocalRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not strLocalRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If strLocalRet(0) = "-1" Then
                        strLocalRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If Not strLocalRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If strLocalRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strLocalRet(0) = "-1"
                            strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = strLocalRet(1)
                            strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strLocalRet(0) = "1"
                        strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If


                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    sta = False
                    strRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    sta = False
                    strRet(0) = "0"
                End If
                ' Element 1 is the reply built by whichever path ran; element 0 reflects only
                ' whether the transaction committed.
                strRet(1) = strLocalRet(1)
                Return strRet
            Catch
                Throw
            Finally
                If sta = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#Region "FnRtnListItem"

        ''' <summary>
        '''  Get the Master List items data from the DB
        ''' </summary>
        ''' <param name="strPurpose"></param>
        ''' <returns>xml string</returns>
        ''' <remarks></remarks>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            ' Returns a list for the client as XML. For "LCharge" it passes the product id as
            ' @P_PrdID; every other purpose is sent with empty parameter collections.
            Try
                Dim strLString As String
                Dim ParamKey1, ParamVal1 As Collection
                ParamKey1 = New Collection
                ParamVal1 = New Collection
                Dim DsPara As New DataSet
                'declaring events
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                ' Product id rules: a null PrdID or an empty CUS_tShrAcctMst gives "Manual". When
                ' the PrdID column is missing, strPrdId keeps whatever an earlier call set and
                ' that value is sent.
                If strPurpose = "LCharge" Then 'Getting the list of Accounts
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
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
                    ' Key and value are added in the same order, so they pair by position in the
                    ' two collections.
                    ParamKey1.Add("@P_PrdID") : ParamVal1.Add(strPrdId)
                End If
                ' Initialised before every list call, under the connection opened above with
                ' strUnqID.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ParamVal1, ParamKey1)
                strLString = objTDll.FnDSToXML(DsObj)
                ' The function result is set by name rather than with Return; the Finally still
                ' closes the connection afterwards.
                FnRtnListItem = strLString
            Catch ex As Exception
                Dim objException As Exception = ex
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region


#Region " FnEvents "

        ''' <summary>
        ''' Handles a field event from the client according to the control name. TXTConstCode looks
        ''' up the constitution, CBOCustomerType resets the member fields, and TXTPrdID loads
        ''' product details and charge ids. It returns status and reply XML in strLclRet, and a
        ''' control with no handler returns "-1" with the unchanged screen.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try


                Dim dsTemp As New DataSet
                Dim StrDtl As String
                Dim strRet(2) As String
                Dim strCusType As String
                ' The shared strLclRet array is reused; its status starts as success and only a
                ' failed lookup sets "0".
                strLclRet(0) = "-1"

                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' CUS_tCusMst and CUS_tShrAcctMst must each have a row 0 with these columns,
                ' whatever control raised the event.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
                Dim strConstCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")


                'Set the connection for the database 
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' An empty constitution code skips the lookup, and no message is added.
                If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strConstCode)
                    ' An empty lookup result counts as an unknown code and leads to the V002
                    ' message below.
                    If strLclRet(1) = "" Then strLclRet(0) = "0"

                    If strLclRet(0) = "-1" Then
                        dsTemp = objTDll.FnXMLToDS(strLclRet(1), "")
                        Dim strconsttyp As String
                        ' Field-state code: "Individual" gives "I" and every other type gives "O",
                        ' which Fntask treats as non-individual.
                        If dsTemp.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            strconsttyp = "I"
                        Else : strconsttyp = "O"
                        End If
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsTemp.Tables(0).Rows(0).Item("ConstType")

                        ' FntaskMember must run before Fntask because it rebuilds TBLOMTASK from
                        ' scratch; rows that Fntask adds first would be removed.
                        If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", strconsttyp)

                    Else
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strRet(1) = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strRet(1), "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If

                End If
                ' A customer-type change always applies the individual field layout, whatever the
                ' constitution.
                If ctrlname = "CBOCustomerType" Then

                    If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, "", "I")
                End If
                '''''''''''''''''''''''''''''''''''
                ''''''''''TO GET THE DETAILS FOR PRODUCT ID
                '''''''''''''''''''''''''''''''''
                If Not (strPrdId = "") And ctrlname = "TXTPrdID" Then
                    ' "-1" means the product is valid. Any other result adds the V002 message with
                    ' the product field's caption and sets status "0".
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                    If strLclRet(0) = "-1" Then
                        Dim dsprd As New DataSet
                        Dim strconsttyp As String
                        ' Member-type details are applied only when the lookup returns a table.
                        ' Its first row must exist, since repatriation and short description are
                        ' read from it.
                        dsprd = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                        If dsprd.Tables.Count > 0 Then

                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsprd.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsprd.Tables(0).Rows(0).Item("PrdShrtDesc")

                            ' Uses the constitution type stored by an earlier TXTConstCode event;
                            ' when it is not "Individual", the non-individual layout is used.
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                strconsttyp = "I"
                            Else : strconsttyp = "O"
                            End If

                            If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                            Fntask(dsRtn, "", strconsttyp)
                        End If
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        ' The string status is compared with the number -1 under Option Strict
                        ' Off, so "-1" matches. The ChargeId field is cleared before the ids are
                        ' joined.
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""
                            ' Charge IDs are joined with "|" and no trailing separator, then
                            ' replace whatever ChargeId already holds. Example: rows "C1",
                            ' "C2" and "C3" on an empty field give "C1|C2|C3", and an existing "X"
                            ' also gives "C1|C2|C3".
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                                End If
                            Next
                        End If  'end of if of chargeid
                        ' Sets status back to success after the charge lookup, since strLclRet is
                        ' shared and may hold an earlier value.
                        strLclRet(0) = "-1"

                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        StrRet(1) = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", StrRet(1), "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                ' Always replaces element 1 with the full reply from dsRtn, so the message text
                ' set in the failure branches reaches the client only inside this XML.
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
        ''' This function sets the enable/visible/readonly and focus features.
        '''  </summary>
        ''' <param name="ds"></param>
        ''' <param name="strmode"></param>
        ''' <param name="strCons"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            ' Adds one TBLOMTASK row for each of 17 personal-detail controls, with flags in the
            ' order enable, visible, readonly, row-hide, clear. "U" and "H" both mean read-only
            ' and "AM" also adds TXTConstCode and TXTPrdID rows. For individuals the controls stay
            ' visible: editable unless read-only. For any other strCons they are hidden and their
            ' rows hidden. TBLOMTASK must already exist with its columns.
            Try
                Dim State As Boolean = False
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                ' "AM" adds two extra rows that make the constitution and product fields
                ' read-only, then continues as the editable layout.
                If strmode = "AM" Then

                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
                End If
                If strmode <> "ReadOnly" Then

                    ' Any value other than "I", such as "O", takes the non-individual layout.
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
                        ' Non-individual: disabled, hidden and row hidden, so these fields drop
                        ' out of the screen.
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


                    End If  'end of strconstcode if
                Else    'end of strmode not readonly
                    ' Read-only individual: visible and read-only but not enabled.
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
                Dim objException As Exception = ex
                Throw
            End Try
        End Function
        ''' <summary>
        ''' This function sets the enable/visible/readonly and focus features for the member data individual
        ''' </summary>
        ''' <param name="ds"></param>
        ''' <param name="strCusType"></param>
        ''' <param name="strmode"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            ' Rebuilds TBLOMTASK with one blank row and the seven flag columns, then adds rows for
            ' the membership fields according to strCusType. "Mem" shows them (read-only in "U" or
            ' "H" mode), "NonMem" hides them, and any other value leaves only the blank row.
            ' Repatriation fields appear only when WhetherRepatriate is "Yes".
            Try
                Dim StrYr As String
                Dim strAcctChrgs As String
                Dim dsTblcharges As DataSet
                Dim strConsType As String
                Dim State As Boolean = False
                ' Tables.Remove throws ArgumentException when no TBLOMTASK table exists, so the
                ' incoming DataSet must already carry one.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                Dim DR As DataRow
                ' This first row stays blank. FnTaskGroup called with IsNewDataRow True writes to
                ' a new row after it, so the first call writes row 1 and row 0 keeps DBNull in
                ' every column.
                DR = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(DR)
                Dim DC As DataColumnCollection = ds.Tables("TBLOMTASK").Columns
                With DC
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                ' Any strCusType other than "Mem" or "NonMem" leaves this empty, and none of the
                ' branches below adds a row.
                Dim strAcctMem As String = ""
                If strCusType = "Mem" Then
                    strAcctMem = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strAcctMem = "HideMemDet"
                Else
                    strAcctMem = ""
                End If

                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strAcctMem = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                        ' The comparison is on the current row value; any value other than "Yes",
                        ' such as "No" or blank, hides the landing and country fields.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        Else
                            ' Hidden repatriation fields are also row-hidden and stay disabled in
                            ' read-only mode.
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        End If

                    Else
                        ' Editable member layout: enabled and visible. LBLAcctID and
                        ' CBOWhetherRepatriate are still read-only here.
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
                            ' In editable mode the hidden repatriation fields stay enabled but are
                            ' not visible and their rows are hidden.
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)


                        End If
                    End If
                ElseIf strAcctMem = "HideMemDet" Then
                    ' Non-members get every membership field enabled but not visible and row
                    ' hidden; TTFTXTConstituent gets no row in this branch.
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
                Dim objException As Exception = ex
                Throw
            End Try
        End Function
#End Region
#Region " Other Functions "

        ''' <summary>
        ''' Schema passed to FuncGetXMLString on every parse and handed to the BL and DAL objects
        ''' before calculation and approval.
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
        ''' Caption XML used to find field captions for messages such as V002 and P010; it is also
        ''' passed to the DAL update.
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
        ''' Returns the next sequence value for Purpose from the "Value" column of the generator's
        ''' reply. A purpose with no current value is first set up starting at 1 with step 1 and
        ''' uses prefix and suffix. An existing purpose uses the location argument instead.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

            Try
                Dim DsInit, dsSeq As DataSet
                Dim strInit, strSeq, strLclRet As String
                With objseq
                    strInit = .GetCurrentValue(strUnqID, Purpose, "")
                    ' An empty current value is taken to mean the sequence has never been set up.
                    If strInit = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strSeq = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        DsInit = objTDll.FnXMLToDS(strSeq, "")
                        Return DsInit.Tables(0).Rows(0).Item("Value")
                    Else
                        ' This call passes strlocation where the first call passed prefix and
                        ' suffix, so prefix and suffix apply only to the very first number.
                        strSeq = .GetNextValue(strUnqID, Purpose, strlocation)
                        dsSeq = objTDll.FnXMLToDS(strSeq, "")
                        Return dsSeq.Tables(0).Rows(0).Item("Value")
                    End If
                End With

            Catch
                Throw
            End Try

        End Function

        ''' <summary>
        ''' This function sets the enable/visible/readonly and focus features to the control.
        '''  </summary>
        ''' <param name="CtlID"></param>
        ''' <param name="yRnEnable"></param>
        ''' <param name="yRnVisible"></param>
        ''' <param name="yRnReadOnly"></param>
        ''' <param name="yRnRowHide"></param>
        ''' <param name="yRnClearCtl"></param>
        ''' <param name="IsNewDataRow"></param>
        ''' <param name="FocusToCtlID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing,
        Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing,
        Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)

            ' Writes one control's flags into TBLOMTASK. Without IsNewDataRow it overwrites the
            ' last row; with it, it writes to a new row after the last. An omitted flag or focus
            ' target is stored as "". Every caller in this class passes True.
            Try
                Dim inti As Integer
                ' With an empty table this is -1. Passing IsNewDataRow True makes it 0 and adds a
                ' row; with False it stays -1 and Rows(-1) throws.
                inti = dsTask.Tables("TBLOMTASK").Rows.Count - 1

                ' Example: two rows, indexes 0 and 1. inti becomes 2, Rows.Count 2 <= 2 adds a
                ' row, and the flags go to the new row 2.
                If IsNewDataRow Then
                    inti = inti + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count() <= inti Then
                        Dim DR As DataRow
                        DR = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(DR)

                    End If
                End If


                With dsTask.Tables("TBLOMTASK").Rows(inti)
                    .Item("CTLID") = CtlID

                    ' An omitted Char parameter is Nothing, which is Chr(0) and equals vbNullChar,
                    ' so it is stored as "". The String arguments "y" and "n" reach these
                    ' parameters as their first character.
                    If Not yRnEnable = vbNullChar Then
                        .Item("ENABLE") = yRnEnable
                    Else
                        .Item("ENABLE") = ""
                    End If

                    If Not yRnVisible = vbNullChar Then
                        .Item("VISIBLE") = yRnVisible
                    Else
                        .Item("VISIBLE") = ""
                    End If

                    If Not yRnReadOnly = vbNullChar Then
                        .Item("READONLY") = yRnReadOnly
                    Else
                        .Item("READONLY") = ""
                    End If

                    If Not yRnRowHide = vbNullChar Then
                        .Item("ROWHIDE") = yRnRowHide
                    Else
                        .Item("ROWHIDE") = ""
                    End If

                    If Not yRnClearCtl = vbNullChar Then
                        .Item("CLEARCTL") = yRnClearCtl
                    Else
                        .Item("CLEARCTL") = ""
                    End If

                    ' VB string comparison treats Nothing and "" as equal, so either gives an
                    ' empty FOCUSTOCTRL.
                    If Not FocusToCtlID = vbNullString Then
                        .Item("FOCUSTOCTRL") = FocusToCtlID
                    Else
                        .Item("FOCUSTOCTRL") = ""
                    End If
                End With
            Catch
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Takes the next number for the purpose and branch, then commits it with SetNextValue.
        ''' When the reply's Changed flag is not "0", the number from that reply is returned instead
        ''' of the first one. With no table or no row in the first reply the function returns
        ''' Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsAuto, dsFin As New DataSet
                Dim strRef As String
                With objseq
                    dsAuto = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsAuto.Tables.Count > 0 Then
                        If dsAuto.Tables(0).Rows.Count > 0 Then
                            strRef = dsAuto.Tables(0).Rows(0).Item("Value")
                            dsFin = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strRef, strPurpose, "", strBrID), "")
                            ' The generator may hand back a different number than the one
                            ' proposed, and Changed shows whether it did.
                            If dsFin.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strRef = dsFin.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strRef
                        End If
                    End If
                End With
            Catch
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Reads the next number only, without SetNextValue, so repeated calls can return the same
        ''' value. An empty first table returns Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

            Try
                Dim dsAuto, dsFin As New DataSet
                Dim strRef As String
                With objseq
                    dsAuto = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsAuto.Tables(0).Rows.Count > 0 Then
                        strRef = dsAuto.Tables(0).Rows(0).Item("Value")
                        Return strRef
                    End If
                End With
            Catch
                Throw
            Finally

            End Try

        End Function

        ''' <summary>
        ''' Stamps one address XML with approval, ownership and audit columns according to the
        ''' operation tag, then returns it in attribute format. "NC" or "GC" get either
        ''' auto-approved or pending values, and "MC" gets modifier fields. "A" is approved and gets
        ''' purpose, id and sub-id. Every tag gets CRTDBY and CRTDDT.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

            Try


                Dim dstempAdds As New DataSet
                Dim strAddXml As String
                Dim dtCrdts As DataTable = New DataTable()
                Dim tempstr(2) As String
                dstempAdds = objTDll.FnXMLToDS(strAddsXml, "")
                ' A result "0" from FnChkApprv gives auto-approved values with LSTAPPRVDBY "Auto".
                ' Any other result marks the row pending and sent to edit.
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    tempstr = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If tempstr(0) = "0" Then
                        FnAssignToDS(dstempAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dstempAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dstempAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dstempAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dstempAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' Because FnAssignToDS skips empty values, these "" arguments only create
                        ' the column. An existing LSTAPPRVDBY, LSTAPPRVDDT or REJECT value is
                        ' kept.
                        FnAssignToDS(dstempAdds, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dstempAdds, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dstempAdds, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dstempAdds, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dstempAdds, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(dstempAdds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dstempAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dstempAdds, "SUBID", SubID, "ITEMDET")
                Else
                    If Oprtn = "MC" Then
                        FnAssignToDS(dstempAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                        FnAssignToDS(dstempAdds, "LSTMODDT", AccessdDt, "ITEMDET")
                    Else
                        ' Tags other than "NC", "GC", "MC" and "A" receive only the creation stamp
                        ' below.
                        If Oprtn = "A" Then
                            tempstr = objuna.FnChkApprv(strUnqID, StrMnuId)
                            If tempstr(0) = "0" Then
                                FnAssignToDS(dstempAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                                FnAssignToDS(dstempAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                                FnAssignToDS(dstempAdds, "APPROVE", "Y", "ITEMDET")
                                FnAssignToDS(dstempAdds, "REJECT", "N", "ITEMDET")
                                FnAssignToDS(dstempAdds, "SENDTOEDIT", "N", "ITEMDET")
                            Else
                                ' When approval is required, the row is still marked approved, but
                                ' the approver name and time are not set here.
                                FnAssignToDS(dstempAdds, "APPROVE", "Y", "ITEMDET")
                                FnAssignToDS(dstempAdds, "REJECT", "N", "ITEMDET")
                                FnAssignToDS(dstempAdds, "SENDTOEDIT", "N", "ITEMDET")
                            End If
                            FnAssignToDS(dstempAdds, "PURPOSE", Purp, "ITEMDET")
                            FnAssignToDS(dstempAdds, "ID", KeyFldID, "ITEMDET")
                            FnAssignToDS(dstempAdds, "SUBID", SubID, "ITEMDET")
                        End If
                    End If
                End If
                ' Stamped for every tag. If the column already exists, only its first row is
                ' written.
                FnAssignToDS(dstempAdds, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dstempAdds, "CRTDDT", AccessdDt, "ITEMDET")

                strAddXml = objTDll.FnXMLInAttrFrmt(dstempAdds)
                Return strAddXml
            Catch
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Sets one string column by name in the table given by TblNumber. That argument is a
        ''' string, so it is used as a table name and the default "0" means a table named "0", not
        ''' the first table.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try
                Dim i As Integer
                ' A new column is filled on every row. An existing column is written only on the
                ' first row. An empty value is never written, so earlier values stay.
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    ' New columns are always created as String, whatever type the value has.
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(0).Item(ItmName) = ItmVal.ToString
                    End If
                End If
            Catch ex As Exception
                Dim objException As Exception = ex
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds a column to the first table and sets it on row 0. Columns.Add throws
        ''' DuplicateNameException when the name already exists, and the table must have at least
        ''' one row.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Dim objException As Exception = ex
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Ensures a string column exists, then writes the value to every row of the table named
        ''' StrTblNum. FnAssignToDS writes an existing column only on row 0, while this writes all
        ''' rows; an empty value writes nothing.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim blnColFound As Boolean = False
            Try
                Dim i As Integer
                ' The name match is an exact, case-sensitive string comparison, so "ApprvBy" and
                ' "APPRVBY" count as different columns.
                For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                        blnColFound = True
                        Exit For
                    End If
                Next i
                If Not blnColFound Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If

                ' With no rows in the table, the column is still added but holds no values.
                For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                    End If
                Next i
            Catch
                Throw
            End Try
        End Function

#End Region

    End Class

End Namespace
