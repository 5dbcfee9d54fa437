' Handles a screen's pay calculation, drafts, approval, rejection, fetch, delete and control
' events on the server. The request methods parse the screen XML with FnAssgnEvToStr, which also
' sets the event fields and the strUnqID key. They open a connection under that key and act on
' evOprtnTag or on the changed control. Most return a status in slot 0 and the rebuilt screen XML
' with messages in slot 1. FnSetToDB and FnDeleteFrmDB write inside transactions governed by
' StrCommitFld, and the task helpers fill TBLOMTASK, which tells the page how to show each
' control. Working state lives in class fields, so FnAssgnEvToStr runs first in each request
' method.
Imports System.Data.SqlClient
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper

Imports WELNONOFRW.FRW
Imports System.Xml.Serialization
Imports System.Web
Imports System.Collections.Generic
Namespace OM_CustInfo
    Public Class OM_LeaveCalculation

#Region "VARIABLE DECLARATION"
        ''' <summary>
        ''' Source of the connection string. FnAssgnEvToStr reads GetCnStr from it at the start of
        ''' each request method.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objBL As New WELNONO.BL_CustInfo.clsBL_CustomerMaster
        ''' <summary>
        ''' Stores and updates screen drafts for the "NF" and "GF" operations of FnSetToDB.
        ''' </summary>
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Data-access object behind the pay checks and runs, the pay fetch, customer-master
        ''' updates and deletes, constitution and product lookups, charge lists and child checks.
        ''' Each of its methods called here takes strUnqID as the first argument.
        ''' </summary>
        Dim objdal As New WELNONO.DAL_CustInfo.clsDAL_LeaveCalculation
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Converts between XML and DataSets and switches nested grid XML between attribute and
        ''' element formats. It also reads the message text for a code and language through
        ''' FNReadResource.
        ''' </summary>
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Reads and changes single named values in the event collection ColnEntVar.
        ''' </summary>
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Moves data both ways between the screen XML and the pair of ColnEntVar plus a DataSet.
        ''' It also builds the accumulated message XML kept in strerrmsg through FuncAppendMessage.
        ''' </summary>
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Connection and transaction handle addressed by strUnqID. The create, begin, commit,
        ''' rollback and close calls in every method use that same key, and the data calls in
        ''' between receive it too.
        ''' </summary>
        Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' Sequence source for FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Its results come back as
        ''' XML whose first row carries a Value column.
        ''' </summary>
        Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Handles approval, rejection and pending-record removal, plus the FnChkApprv check used
        ''' by FnAssignAddsToDS. Each result comes back as a status array.
        ''' </summary>
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        ''' <summary>
        ''' Writes the address rows collected in the approval path of FnSetToDB.
        ''' </summary>
        Dim objadd As New DAL_Address
        ''' <summary>
        ''' Event values from the request, such as evUsrId, evMnuId and evOprtnTag. FnAssgnEvToStr
        ''' fills it and later steps read from it. It is passed back whenever a reply is serialised,
        ''' so a change such as the evTaskName update in FnFetchFrmDB reaches the caller.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim _ParentMnuId As String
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
        ''' <summary>
        ''' StrCommitFld is the commit switch for the write paths. They set it to "-1" at the start,
        ''' any failed step turns it to "0", and the last step commits on "-1" and rolls back
        ''' otherwise. It keeps its value between calls on the same instance, which is why each
        ''' write path resets it first.
        ''' </summary>
        Dim StrBrId, strchecksum, StrCommitFld As String
        Dim stradd As String
        Dim strCrtdDtTime As String
        Dim strerrmsg, strlang As String
        ''' <summary>
        ''' strOPRTN holds evOprtnTag and picks the branch in FnSetToDB and FnFetchFrmDB. strUnqID
        ''' is the connection key built in FnAssgnEvToStr.
        ''' </summary>
        Dim strTblName, strOPRTN, strUnqID, strScrMnVal As String
        Dim strMsgID, StrFldNm, StrtblNm As String
        Dim mode As String
        Dim strconn, strPrdId, StrDispFld, strCusId, StrMsgParam As String
        ''' <summary>
        ''' strtxnflag is "Y" from the moment FnSetToDB begins a transaction until its commit or
        ''' rollback sets it back to "N". The Finally block therefore rolls back only when an
        ''' exception leaves a transaction open.
        ''' </summary>
        Dim strscreenxml, StrOprBrId, strtxnflag, strScrID As String
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        ''' <summary>
        ''' dsRtn is the request parsed a second time by the request methods, and most replies are
        ''' rebuilt from it. ds is the copy filled by FnAssgnEvToStr and serves draft updates, child
        ''' checks, fetch results and deletes.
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
        ''' Shared reply array with slots 0 to 2: slot 0 carries the status and slot 1 the reply
        ''' XML. FnInitPage, FnDeleteFrmDB and FnCallFrmUIEvent declare a local array of the same
        ''' name, so only FnSetToDB and FnFetchFrmDB use this one. In those two, a slot not set
        ''' during a call keeps what an earlier call left.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String
        Dim strChargeID(2) As String
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        ''' <summary>
        ''' strLclRet takes the result of most data calls, and several calls replace the whole array
        ''' with the one returned. FnCallFrmUIEvent writes its slot 0 before any call has filled it,
        ''' relying on the array allocated here.
        ''' </summary>
        Dim strLclRet(2) As String
        Dim strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        Dim inti, IntVald As Integer
#End Region

#Region "Function InitPage"
        ''' <summary>
        ''' Builds the first reply for the screen. FnAssgnEvToStr fills a local DataSet and the
        ''' event fields, and the request is parsed again into dsRtn. A connection is created and
        ''' closed under strUnqID with no data call in between. The reply is dsRtn serialised with
        ''' whatever strerrmsg holds, with status "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim ds As New DataSet
                Dim StrRet(2) As String
                ' The local ds hides the field of the same name, so the field keeps its previous
                ' contents during this call.
                ds.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncCloseConnection(strUnqID)
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            End Try
        End Function
#End Region
#Region "Public Properties Implementation"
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
#End Region
#Region "FnAssgnEvToStr()"
        ''' <summary>
        ''' Fills the per-request fields that the request methods need. It parses strXML into DS and
        ''' the shared ColnEntVar, reads the connection string, and copies seven event values into
        ''' fields. Callers run it first because strUnqID, strOPRTN, strlang and StrMnuId are read
        ''' by nearly every later step.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                strconn = objBbkConfig.GetCnStr
                'Retrieve Values from Collection
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The connection key is user, menu and timestamp joined, with spaces removed. For
                ' example, user U1, menu M5 and time value "T 9" give "U1M5T9". Two requests with
                ' the same three values produce the same key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")

            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
#Region "Function FnSetToDB()"
        ''' <summary>
        ''' Performs the write operation chosen by evOprtnTag. "E" runs the monthly pay calculation,
        ''' "NF" and "GF" insert or update a draft, "A" approves a pending record and applies it,
        ''' and "R" rejects it. Branch, year, month and leave type are read from TBLCONTROL before
        ''' the branch is chosen, so those columns must be present for every operation. Slot 1 of
        ''' the result is dsRtn serialised with the appended messages. The Finally block rolls back
        ''' an open transaction and closes the connection.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim Brn, StrMnth, strselection As String
            Dim i, Year As Integer
            Dim dsearnings As New DataSet
            Dim dsdeduction As New DataSet
            Dim dsnewCopy As New DataSet
            Dim dsConst As New DataSet
            Dim j As Integer
            ' Fixed digit placed between the customer-type letter and AutoNum when the account
            ' number is composed in the approval path.
            Dim StrCtlID As String = "0"

            Dim strAccID, strConstCode, strCustomerType, strValues, strMstCusID As String
            Dim intCount As Integer

            Try
                Dim intint, intca, intValu As Integer
                Dim strAcctNo, StrShrID, stradds As String

                ' Starts at success; each failing step below turns it to "0".
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' The request is parsed a second time into dsRtn, so ds and dsRtn are both filled
                ' from the same XML.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' HDU_PK_ID identifies the stored draft that the "GF" branch updates.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strTblName = dsRtn.Tables(0).TableName
                Brn = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchID")
                Year = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
                StrMnth = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
                strselection = dsRtn.Tables("TBLCONTROL").Rows(0).Item("LevType")
                ' A connection is opened for every operation, but only the draft, approve and
                ' reject branches begin a transaction on it.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Pay calculation: FnCheckPayProc returns a status cell for the month and year.
                ' "PN" stops with a message that the previous month is not calculated, "CY" stops
                ' because this month is already calculated, and any other code runs FnExecPayProc.
                ' Each stop commits and returns "-1" with its message in slot 1. When the check
                ' does not return "-1" or has no rows, control falls through to the shared reply
                ' at the end of the method.
                If strOPRTN = "E" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Dim dsHouse As New DataSet
                    strLclRet = objdal.FnCheckPayProc(strUnqID, StrMnth, Year)
                    If strLclRet(0) = "-1" Then
                        Dim dsChkMode As New DataSet
                        dsChkMode = objTDll.FnXMLToDS(strLclRet(1), "")
                        If dsChkMode.Tables(0).Rows.Count > 0 Then
                            ' Only row 0, column 0 of the check result is compared; further rows
                            ' are ignored.
                            If dsChkMode.Tables(0).Rows(0)(0) = "PN" Then
                                StrRet(0) = "-1"
                                ' These messages are fixed English text with code P020, built
                                ' inline rather than read with FNReadResource, so strlang does not
                                ' change them.
                                Dim StrPartNull As String = "<ERRMSG>" & "<Process><ID>P020</ID><CTRLID /><MSGVALUE>Not Calculated For Previous Month</MSGVALUE></Process>" & "</ERRMSG>"
                                objtxn.FuncCommitTransaction(strUnqID)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrPartNull)
                                Return StrRet
                            End If
                            If dsChkMode.Tables(0).Rows(0)(0) = "CY" Then
                                StrRet(0) = "-1"
                                Dim StrRecAlrdyExist As String = "<ERRMSG>" & "<Process><ID>P020</ID><CTRLID /><MSGVALUE>Already Calculated For This Month</MSGVALUE></Process>" & "</ERRMSG>"
                                objtxn.FuncCommitTransaction(strUnqID)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrRecAlrdyExist)
                                Return StrRet
                            End If
                            ' The branch, month, year and leave-type selection from TBLCONTROL
                            ' drive the run. Any returned row counts as success; with no rows, no
                            ' message is added and control continues to the shared reply.
                            strLclRet = objdal.FnExecPayProc(strUnqID, Brn, StrMnth, Year, strselection)
                            Dim dse As New DataSet
                            dse = objTDll.FnXMLToDS(strLclRet(1), "")
                            If dse.Tables(0).Rows.Count > 0 Then
                                StrRet(0) = "-1"
                                strerrmsg = "<ERRMSG>" & "<Process><ID>P020</ID><CTRLID /><MSGVALUE>Calculated Successfully </MSGVALUE></Process>" & "</ERRMSG>"
                                objtxn.FuncCommitTransaction(strUnqID)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                                Return StrRet
                            End If
                        End If
                    End If
                End If
                ' Draft insert: the whole of dsRtn is serialised and stored with the menu, record
                ' key, branch and display field. This happens inside a transaction that is rolled
                ' back when the insert does not return "-1".
                If strOPRTN = "NF" Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If (strLclRet(0) = "-1") Then
                    Else
                        StrCommitFld = "0"
                    End If

                    ' Messages and status follow StrCommitFld: P005 with "-1" on success, E001
                    ' with "0" on failure. The commit or rollback that follows resets strtxnflag,
                    ' so the Finally block does not roll back a second time.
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

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(ds)
                    strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If (strLclRet(0) = "-1") Then
                    Else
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
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"

                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strAppRet(0) = "1" Then


                        Dim doldamt As New DataSet
                        ' Slot 1 of the approval result is parsed into a table whose row 0, column
                        ' 0 holds the stored screen XML. The remaining columns carry values that
                        ' are copied as named columns onto that screen data.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")

                        doldamt = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")

                        ' dsnew is the working copy that is edited and written back; doldamt stays
                        ' as parsed.
                        dsnew = doldamt.Copy

                        ' Column 0 is skipped because it is the screen XML itself. For example,
                        ' columns XML, A and B copy A and B onto every row of CUS_tCusMst; an
                        ' empty value adds the column but writes nothing.
                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            Call FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i), "CUS_tCusMst")
                        Next

                        Dim FnId As Object
                        ' The detail grid is stored as XML inside one cell. It is parsed,
                        ' converted to element format and parsed again so its rows form table
                        ' ITEMDET, then stamped with the same columns as above. It is finally
                        ' written back into the same cell in attribute format.
                        FnId = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")

                        ' An empty cell skips the grid, and the table and row checks below skip
                        ' XML that parses to no rows.
                        If FnId <> "" Then
                            dsearnings = objTDll.FnXMLToDS(FnId, "")

                            If dsearnings.Tables.Count > 0 Then
                                If dsearnings.Tables(0).Rows.Count > 0 Then
                                    FnId = objTDll.FnXMLInEltFrmt(dsearnings)
                                    dsearnings = objTDll.FnXMLToDS(FnId, "")
                                    dsearnings.Tables(0).TableName = "ITEMDET"
                                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                        Call FnAssignToDSApp(dsearnings, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i), "ITEMDET")

                                    Next
                                    dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsearnings)

                                End If

                            End If

                        End If
                        Dim DesId As Object
                        DesId = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")

                        ' The description grid gets the same round trip as the detail grid,
                        ' starting from the CUS_tMemTypes cell.
                        If DesId <> "" Then

                            dsdeduction = objTDll.FnXMLToDS(DesId, "")

                            DesId = objTDll.FnXMLInEltFrmt(dsdeduction)

                            dsdeduction = objTDll.FnXMLToDS(DesId, "")
                            dsdeduction.Tables(0).TableName = "ITEMDET"
                            For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                Call FnAssignToDSApp(dsdeduction, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0).Item(i), "ITEMDET")

                            Next

                            dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsdeduction)

                        End If

                        objdal.ScrXmlSchema = _ScrXmlSchema

                        Dim strNewFlag, strAddNewFlag As String
                        ' Flags passed to the master update are "N" and "Y" here, while the reject
                        ' branch passes "R" and "N". Their meaning is decided inside
                        ' FuncCUS_sUPDCusMst.
                        strNewFlag = "N"
                        strAddNewFlag = "Y"
                        strMstCusID = dsRtn.Tables(0).Rows(0).Item("CusId")

                        strAccID = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                        Dim strConstype As String

                        ' The constitution code is looked up to turn ConstType into one
                        ' customer-type letter for the account number. "Individual" gives "I",
                        ' "Institution" gives "N", and any other value gives "T". The lookup must
                        ' return at least one row.
                        dsConst = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")), "")
                        strConstype = dsConst.Tables(0).Rows(0).Item("ConstType")

                        If strConstype = "Individual" Then
                            strCustomerType = "I"
                        ElseIf strConstype = "Institution" Then
                            strCustomerType = "N"
                        Else
                            strCustomerType = "T"

                        End If


                        ' The branch is left-padded with zeros to three characters: "7" becomes
                        ' "007", "42" becomes "042", an empty value becomes "00", and "123" or
                        ' anything longer stays as it is.
                        StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                        If Len(StrBrId) <= 1 Then
                            StrBrId = "00" & StrBrId
                        ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                            StrBrId = "0" & StrBrId
                        End If
                        Dim Shrcode As String

                        ' ShrType, which the product event fills from PrdShrtDesc, picks the
                        ' leading letter. "ASREP" or "ASINST" in any letter case give "A", exactly
                        ' "BS" gives "B", and everything else gives "N".
                        Shrcode = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")

                        If UCase(Shrcode) = "ASREP" Or UCase(Shrcode) = "ASINST" Then
                            Shrcode = "A"
                        ElseIf Shrcode = "BS" Then
                            Shrcode = "B"
                        Else
                            Shrcode = "N"

                        End If
                        ' Builds the account number from the parts above. For example, share type
                        ' "asrep", branch "7", ConstType "Individual", fixed digit "0" and AutoNum
                        ' "15" give "A" + "007" + "I" + "0" + "15" = "A007I015".
                        strAcctNo = Shrcode + StrBrId + strCustomerType + StrCtlID + strAccID
                        ' The composed number is stored in NewCusID only when it differs from the
                        ' current CusId. It is then announced with message P010, whose parameters
                        ' are the CusID caption given twice, joined by "|", followed by the new
                        ' number.
                        If Not strMstCusID.Trim = strAcctNo.Trim Then
                            dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = strAcctNo.Trim
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strAcctNo, "")
                        End If

                        ' ChargeID holds the selected charges as one "|"-joined string. When any
                        ' are selected, the request time and user are written to LSTAPPRVDDT and
                        ' LSTAPPRVDBY of the charge table.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                        If Not SelectedItems = "" Then
                            Call FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            Call FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If

                        ' The merged record goes back as screen XML, together with the override
                        ' flag, the two flags, the operation and the caption schema. Slot 0 "-1"
                        ' means the update succeeded.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strNewFlag, strAddNewFlag, strOPRTN, _ScrXmlCaption)


                        ' FnChkChildApproval can change strLclRet in place, setting slot 0 to "0"
                        ' and slot 1 to the collected messages, so the status is tested only after
                        ' it runs.
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' On failure, the messages from the update or child check become the
                        ' reply, the transaction is rolled back, and strLclRet is returned at
                        ' once. strtxnflag is reset first, so the Finally block only closes the
                        ' connection.
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet

                        End If
                        ' After a successful update, the pending record for this menu and record
                        ' key is removed; a failed removal also turns the commit switch off.
                        If strLclRet(0) = "-1" Then


                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If Not strLclRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        ' Addresses: cell 0 of TBLCONTROL holds address XML. Each row is copied
                        ' into the single ITEMDET row of dsAdd, with columns created from the
                        ' first row, and the dssupd columns are added on the first pass only.
                        ' Later rows overwrite that same row, so the added columns keep their
                        ' first values. Each row is finished by FnAssignAddsToDS with purpose
                        ' "CUS" and sub-ID "1", and all rows are sent together.
                        If strLclRet(0) = "-1" Then
                            dsnewCopy = dsnew.Copy
                            strShrID = dsnewCopy.Tables("TBLCONTROL").Rows(0).Item(0)
                            If Not strShrID = "" Then
                                dsAddRef = objTDll.FnXMLToDS(strShrID, "")
                                strShrID = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(strShrID, "")
                                dsAdd = New DataSet
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow()
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""


                                For intint = 0 To dsAddRef.Tables(0).Rows.Count - 1

                                    For intca = 0 To dsAddRef.Tables(0).Columns.Count - 1

                                        If intint = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intca).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0).Item(intca) = dsAddRef.Tables(0).Rows(intint).Item(intca)
                                    Next
                                    If intint = 0 Then
                                        For intValu = 1 To dssupd.Tables(0).Columns.Count - 1
                                            Call FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(intValu).ToString, dssupd.Tables(0).Rows(0).Item(intValu), "ITEMDET")
                                        Next
                                    End If

                                    strShrID = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    stradds = FnAssignAddsToDS("CUS", strMstCusID, "1", strShrID, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd += stradds

                                Next

                                ' Each fragment carries its own NewDataSet wrapper. All wrappers
                                ' are stripped and one is put around the joined rows, so two
                                ' addresses give "<NewDataSet>" + first + second +
                                ' "</NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"


                                ' The joined addresses are written in one call with flags "Y" and
                                ' "A"; a failure turns the commit switch off.
                                strAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                If Not strAddRet(0) = "-1" Then
                                    StrCommitFld = "0"
                                End If

                            End If

                        End If


                        ' P003 is chosen on success and E001 otherwise; the text for the chosen ID
                        ' is read in strlang further down.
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
                    ElseIf strAppRet(0) = "4" Then

                        ' Code "4": the record in dsRtn goes through FnCheckChildApprvl and then
                        ' FnChkChildApproval. On failure, the transaction is rolled back here and
                        ' status "0" is set. On success, the pending record is removed and message
                        ' V040 is chosen.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)

                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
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
                            If Not strLclRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If

                            strMsgID = "V040"

                        End If

                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If

                    ' An empty strMsgID leaves the collected messages as they are. Otherwise the
                    ' resource text for the ID in strlang is appended with type Process.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")

                    End If
                    ' Single commit or rollback for the approval path; StrRet(0) mirrors it as
                    ' "-1" or "0".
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
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    Dim strRejMsgID As String()

                    strRejMsgID = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                    If strRejMsgID(0) = "-1" Then
                        Dim strNewFlagBK, strAddNewFlagBK As String
                        strNewFlagBK = "R"
                        strAddNewFlagBK = "N"
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strNewFlagBK, strAddNewFlagBK, strOPRTN, "")



                        If Not strLclRet(0) = "-1" Then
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
                        StrRet(0) = strRejMsgID(0)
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
                ' Common reply for the draft, approve and reject paths, and for pay-calculation
                ' requests that did not return earlier: dsRtn serialised with the collected
                ' messages.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                ' Runs on every exit, including early returns: a transaction still marked open is
                ' rolled back, then the connection is closed.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "FnChkChildApproval"


        ''' <summary>
        ''' Runs the child approval check for the branch, product and account in ds at the business
        ''' date and merges its messages into strLclRet. A failing caller result keeps its message
        ''' as the start of the list. When the check returns "0", each result row with ERRORNO and
        ''' VALUE becomes one ERROR message and slot 0 becomes "0". The result travels only through
        ''' the ByRef array; both callers ignore the return value.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try
                Dim dsMsgIDs As DataSet
                Dim strMsgID() As String
                Dim StrOpAcctIDs, strMOpDt, strMsgVal As String
                Dim i As Integer

                strMsgID = New String(2) {}

                ' evBusnsDt comes from the event collection, so FnAssgnEvToStr must have run
                ' earlier in the same request.
                strMOpDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                StrOpAcctIDs = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
                strMsgID = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrOpAcctIDs, strMOpDt)

                ' A failing caller result seeds strerrmsg, so the messages below are appended
                ' after it instead of replacing it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If

                dsMsgIDs = New DataSet
                If strMsgID(0) = "0" Then
                    dsMsgIDs = objTDll.FnXMLToDS(strMsgID(1), "")
                    ' For example, two rows with codes X1 and X2 append two messages. Each is
                    ' built from the resource text for its code with VALUE filled in as
                    ' parameters, and slot 1 ends up holding the whole list.
                    For i = 0 To dsMsgIDs.Tables(0).Rows.Count - 1
                        strLclRet(0) = strMsgID(0)
                        strerrmsg1 = objTDll.FNReadResource(dsMsgIDs.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                        strMsgVal = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsMsgIDs.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(dsMsgIDs.Tables(0).Rows(i).Item("ERRORNO")), "ERROR", strMsgVal, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
#Region "Function FnFetchFrmDB()"
        ''' <summary>
        ''' Read path: for operation "V" it fetches the pay figures for the employee in EmpNo for
        ''' the given year and month and copies them into TBLCONTROL of ds, which is returned.
        ''' Status "0" from the fetch becomes message V017 with reply status "1", and any other
        ''' status returns "-1". Every other tag reaches the RFRSH block.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' EmpNo serves both as the employee for the fetch and as the record key.
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                Dim strMnth, stryr As String

                stryr = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
                strMnth = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    strLclRet = objdal.FnFetchPayProc(strUnqID, strCusId, stryr, strMnth)
                    If strLclRet(0) = "-1" Then
                        Dim dsEmpPay, dsShrSub As New DataSet
                        Dim dsEmpPayTmp As New DataSet
                        Dim drC As DataRow
                        dsEmpPayTmp = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' The figures go into ds because the "V" reply is built from ds, not
                        ' dsRtn. They come from row 0 of the fetch result only.
                        drC = ds.Tables("TBLCONTROL").Rows(0)

                        ' Thirty-one columns are copied one by one by name. Each must exist in
                        ' both tables, or the copy stops with an exception.
                        drC("TotEar") = dsEmpPayTmp.Tables(0).Rows(0).Item("TotEar")
                        drC("Basic") = dsEmpPayTmp.Tables(0).Rows(0).Item("Basic")
                        drC("SpPay") = dsEmpPayTmp.Tables(0).Rows(0).Item("SpPay")
                        drC("HRA") = dsEmpPayTmp.Tables(0).Rows(0).Item("HRA")
                        drC("DA") = dsEmpPayTmp.Tables(0).Rows(0).Item("DA")
                        drC("SplAllow") = dsEmpPayTmp.Tables(0).Rows(0).Item("SplAllow")
                        drC("CCA") = dsEmpPayTmp.Tables(0).Rows(0).Item("CCA")
                        drC("ConveyAllow") = dsEmpPayTmp.Tables(0).Rows(0).Item("ConveyAllow")
                        drC("CashAllow") = dsEmpPayTmp.Tables(0).Rows(0).Item("CashAllow")
                        drC("WashAllow") = dsEmpPayTmp.Tables(0).Rows(0).Item("WashAllow")
                        drC("DeputAllow") = dsEmpPayTmp.Tables(0).Rows(0).Item("DeputAllow")
                        drC("TotDedu") = dsEmpPayTmp.Tables(0).Rows(0).Item("TotDedu")
                        drC("NetPay") = dsEmpPayTmp.Tables(0).Rows(0).Item("NetPay")
                        drC("FestAdv") = dsEmpPayTmp.Tables(0).Rows(0).Item("FestAdv")
                        drC("LIC") = dsEmpPayTmp.Tables(0).Rows(0).Item("LIC")
                        drC("GrpIns") = dsEmpPayTmp.Tables(0).Rows(0).Item("GrpIns")
                        drC("RecDep") = dsEmpPayTmp.Tables(0).Rows(0).Item("RecDep")
                        drC("Pf") = dsEmpPayTmp.Tables(0).Rows(0).Item("Pf")
                        drC("VolPF") = dsEmpPayTmp.Tables(0).Rows(0).Item("VolPF")
                        drC("SSLPrin") = dsEmpPayTmp.Tables(0).Rows(0).Item("SSLPrin")
                        drC("SSLInt") = dsEmpPayTmp.Tables(0).Rows(0).Item("SSLInt")
                        drC("HBA1") = dsEmpPayTmp.Tables(0).Rows(0).Item("HBA1")
                        drC("HBA2") = dsEmpPayTmp.Tables(0).Rows(0).Item("HBA2")
                        drC("HBA3") = dsEmpPayTmp.Tables(0).Rows(0).Item("HBA3")
                        drC("HBA4") = dsEmpPayTmp.Tables(0).Rows(0).Item("HBA4")
                        drC("HBAInt") = dsEmpPayTmp.Tables(0).Rows(0).Item("HBAInt")
                        drC("VechAdv") = dsEmpPayTmp.Tables(0).Rows(0).Item("VechAdv")
                        drC("ScrInt") = dsEmpPayTmp.Tables(0).Rows(0).Item("ScrInt")
                        drC("Quarters") = dsEmpPayTmp.Tables(0).Rows(0).Item("Quarters")
                        drC("IncTax") = dsEmpPayTmp.Tables(0).Rows(0).Item("IncTax")
                        drC("OtherRec") = dsEmpPayTmp.Tables(0).Rows(0).Item("OtherRec")

                        drC = Nothing

                    End If



                    ' Status "0" from the fetch is reported with message V017 and becomes "1" in
                    ' the reply.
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
                    ' Both tags jump to the refresh block; the empty "G" branch reaches it by
                    ' falling through.
                    GoTo RFRSH
                ElseIf strOPRTN = "H" Then
                    GoTo RFRSH
                ElseIf strOPRTN = "V" Then
                End If
' Refresh: evTaskName is set to ChkLstBoxLoad in the event collection so the serialised reply
' carries it, and slot 0 is left empty rather than "-1".
RFRSH:
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(0) = ""
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "Function FnDeleteFrmDB"
        ''' <summary>
        ''' Deletes a record identified by BrId and CusID from the first table of the request. When
        ''' FnCusMstAppChk returns "-1", child records are checked first, and any found are reported
        ''' one message each while the work is rolled back. Otherwise, and for every other approval
        ''' status, pending records are removed and FnDelCusMst deletes the record, all in one
        ''' transaction. Slot 0 of the result is "-1" when committed and "0" when rolled back, and
        ''' slot 1 holds the messages.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim tran As Boolean
            Try
                Dim StrRet(2), Ret(2) As String
                Dim dsvalidate As New DataSet
                Dim MsgCode As String
                Dim MsgDesc As String
                StrRet(0) = "-1"
                Ret(0) = "-1"
                Dim strAppCodeChk As String


                strAppCodeChk = "-1"
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                StrBrId = ds.Tables(0).Rows(0).Item("BrId")
                strCusId = ds.Tables(0).Rows(0).Item("CusID")

                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                ' The record key is branch and customer ID joined by "|", so "007" and "A007I015"
                ' give "007|A007I015". It is written into ScrMVal of TBLCONTROL together with the
                ' menu ID.
                strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
                strTblName = ds.Tables(0).TableName
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
                ' The request is parsed into ds again before ds is serialised back into strXml for
                ' FnDelCusMst.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strXml = objTDll.FnDSToXML(ds)


                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' tran marks the open transaction, so the Finally block rolls back if an exception
                ' escapes before the commit or rollback below.
                tran = True
                strAppCodeChk = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
                If strAppCodeChk = "-1" Then
                    ' FnCusChkChildexist returns "-1" to let the delete proceed. Otherwise its
                    ' slot 1 lists ERRORNO and VALUE rows, each turned into one VALIDATION
                    ' message, and the delete is not attempted.
                    StrRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                    If Not StrRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If Not StrRet(0) = "-1" Then
                        dsvalidate = objTDll.FnXMLToDS(StrRet(1), "")
                        For IntVald = 0 To dsvalidate.Tables(0).Rows.Count - 1
                            MsgCode = objTDll.FNReadResource(dsvalidate.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                            MsgDesc = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsvalidate.Tables(0).Rows(IntVald).Item("VALUE"), MsgCode)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsvalidate.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", MsgDesc, "")
                            StrRet(0) = "0"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next
                    Else
                        ' Pending records for this menu and key are removed before the record
                        ' itself. If that fails, E001 is added, slot 0 becomes "1", and nothing is
                        ' deleted.
                        StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)


                        If Not StrRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrRet(0) = "-1" Then
                            StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                            If Not StrRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                StrRet(0) = "-1"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                ' A failed delete passes its own message XML through as the reply
                                ' messages, replacing those collected so far.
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
                    ' For any approval status other than "-1", the child check is skipped and the
                    ' same removal and delete sequence runs.
                    StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If Not StrRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                        If Not StrRet(0) = "-1" Then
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
                ' Ret, not StrRet, is returned, so slot 0 reports only whether the work was
                ' committed ("-1") or rolled back ("0"). The statuses "0" and "1" set above are
                ' not returned.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    tran = False
                    Ret(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    tran = False
                    Ret(0) = "0"
                End If
                Ret(1) = StrRet(1)
                Return Ret
            Catch
                Throw
            Finally

                If tran = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "Function FnRtnListItem"
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim strReturn As String
                Dim strKey As Collection
                Dim strValue As Collection
                strKey = New Collection
                strValue = New Collection

                Dim dsrtnListI As New DataSet

                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)

                If strPurpose = "LCharge" Then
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

                    ' Keys and values go into two parallel collections matched by position.
                    ' Passing Nothing for the key, before and after arguments of Collection.Add
                    ' appends without a lookup key.
                    strKey.Add("@P_PrdID", Nothing, Nothing, Nothing)
                    strValue.Add(strPrdId, Nothing, Nothing, Nothing)

                End If
                ' FuncInitComp is called on the shared object before each list request.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, strValue, strKey)
                strReturn = objTDll.FnDSToXML(DsObj)
                Return strReturn
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "Function FnCallFrmUIEvent"
        ''' <summary>
        ''' Reacts to a change in the control named by ctrlname and returns dsRtn with updated
        ''' values and TBLOMTASK rows. TXTConstCode looks up the constitution and records its type,
        ''' and CBOCustomerType rebuilds the task rows for an individual. TXTPrdID validates the
        ''' product and fills the repatriation flag, share type and charge list. Slot 0 is "-1"
        ''' unless a lookup fails, in which case a V002 message names the field and slot 0 is "0".
        ''' The function has no declared type, so it returns Object.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim StrRet(2) As String
                Dim dsAcct As New DataSet
                strLclRet(0) = "-1"
                Dim strConstCode As Object
                Dim StrConst As String
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' These four values are read before any branch, so BrID, PrdID, CusID and
                ' ConstCode must exist in the request even for events that do not use them.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
                strConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strConstCode)
                    ' An empty lookup result is treated as an unknown code and reported with V002.
                    If strLclRet(1) = "" Then strLclRet(0) = "0"
                    If strLclRet(0) = "-1" Then
                        dsAcct = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Only "Individual" gives "I"; every other type gives "O", and Fntask
                        ' treats any value other than "I" as the non-individual layout.
                        If dsAcct.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            StrConst = "I"
                        Else
                            StrConst = "O"

                        End If


                        ' ConstypeHdn keeps the type on the screen, so a later TXTPrdID event can
                        ' choose the layout without another lookup.
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsAcct.Tables(0).Rows(0).Item("ConstType")

                        ' FntaskMember removes and recreates TBLOMTASK before adding its rows, and
                        ' Fntask then appends to that table, so this order keeps both sets of
                        ' rows. When CustomerType is neither "Member" nor "Non Member", Fntask
                        ' appends to the table the request already carried.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")

                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If
                        Call Fntask(dsRtn, "", StrConst)


                    Else
                        Dim mode As String

                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        mode = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", mode, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If
                End If
                ' Changing the customer type always uses the individual layout, whatever
                ' ConstypeHdn holds.
                If ctrlname = "CBOCustomerType" Then
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")

                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")

                    End If
                    Call Fntask(dsRtn, "", "I")

                End If
                If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                    ' FuncIsValidProduct must return "-1" before the product details, layout and
                    ' charges are filled.
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                    If strLclRet(0) = "-1" Then

                        Dim dsprod As New DataSet
                        Dim strPrdTypeCode As String
                        ' HasRepatriate sets the repatriation choice, and PrdShrtDesc becomes
                        ' ShrType, which the approval path later maps to the first letter of the
                        ' account number.
                        dsprod = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                        If dsprod.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsprod.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsprod.Tables(0).Rows(0).Item("PrdShrtDesc")

                            ' The layout follows the type stored by an earlier TXTConstCode event;
                            ' an empty ConstypeHdn gives "O".
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                StrConst = "I"
                            Else
                                StrConst = "O"
                            End If

                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                Call FntaskMember(dsRtn, "Mem")

                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                Call FntaskMember(dsRtn, "NonMem")

                            End If
                            Call Fntask(dsRtn, "", StrConst)
                        End If


                        ' CDbl turns the status text into a number, so "-1" matches; a status that
                        ' is not numeric raises an error.
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        If CDbl(strChargeID(0)) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""
                            ' Charge ids are joined with "|" and no separator follows the last
                            ' one, so rows C1, C2 and C3 give "C1|C2|C3". The result replaces
                            ' whatever ChargeId already holds.
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                                End If
                            Next


                        End If

                        ' The product path reports success once the product is valid, whatever the
                        ' charge lookup returned.
                        strLclRet(0) = "-1"
                    Else
                        Dim mode As String

                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        mode = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", mode, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If
                End If

                ' Slot 1 is always replaced by dsRtn serialised with strerrmsg. The message placed
                ' in slot 1 by a failing branch therefore reaches the caller through strerrmsg.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "Public Function Fntask"
        ''' <summary>
        ''' Appends one TBLOMTASK row for each of seventeen controls in one of four layouts.
        ''' Editable with "I": enabled and visible. Editable otherwise: disabled, hidden and row
        ''' hidden. Read-only with "I": visible, disabled and read-only. Read-only otherwise:
        ''' hidden, read-only and row hidden. Modes "U" and "H" count as read-only, and mode "AM"
        ''' first adds rows making TXTConstCode and TXTPrdID enabled, visible and read-only. The
        ''' flag order in each call is enable, visible, read-only, row hide, clear.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try

                Dim blnenable As Boolean = False
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If


                If strmode = "AM" Then
                    Call FnTaskGroup(ds, "TXTConstCode", CChar("y"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", CChar("y"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                End If
                ' inline xml based tasks started
                If strmode <> "ReadOnly" Then

                    If strCons = "I" Then
                        Call FnTaskGroup(ds, "CBOEducation", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "CBOEducation", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)

                    End If
                Else


                    If strCons = "I" Then
                        Call FnTaskGroup(ds, "CBOEducation", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)


                    Else
                        Call FnTaskGroup(ds, "CBOEducation", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOOccupation", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOProffession", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOGrade", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTEmployersName", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOSurType", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOTitle", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTDepndLName", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBODepndReln", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "DivGRDDetail", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", CChar("n"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)


                    End If

                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
#Region "Task For Member"
        ''' <summary>
        ''' Recreates TBLOMTASK with seven string columns and one blank row, then appends rows for
        ''' the member-account controls. "Mem" shows them, enabled unless strmode is "U" or "H", and
        ''' shows or hides the repatriation controls by WhetherRepatriate. "NonMem" keeps them
        ''' enabled but hides them and their rows, and any other value leaves only the blank row.
        ''' DataTableCollection.Remove throws when the table is absent, so the incoming ds must
        ''' already hold TBLOMTASK.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Dim blnenable As Boolean = False
            Try
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")

                ' This first row stays blank, since every FnTaskGroup call in this document passes
                ' IsNewDataRow True and appends its own row after it.
                Dim tdrow As DataRow = ds.Tables("TBLOMTASK").NewRow()

                ds.Tables("TBLOMTASK").Rows.Add(tdrow)

                Dim tdcol As DataColumnCollection = ds.Tables("TBLOMTASK").Columns
                With tdcol
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With

                Dim strDesc As String = ""

                If strCusType = "Mem" Then
                    strDesc = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strDesc = "HideMemDet"
                Else
                    strDesc = ""
                End If
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strDesc = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then

                        Call FnTaskGroup(ds, "TXTAltID", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTPrdID", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "LBLAcctID", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", CChar("n"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOAcctCyID", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CKLChargeId", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        ' Only the exact text "Yes" shows the repatriation controls; any other
                        ' value hides them with their rows. Row 0 of CUS_tShrAcctMst must exist.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", CChar("n"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)

                        Else
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", CChar("n"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)


                        End If

                    Else
                        Call FnTaskGroup(ds, "TXTAltID", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "TXTPrdID", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "LBLAcctID", CChar("y"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", CChar("y"), CChar("y"), CChar("y"), CChar("n"), CChar("n"), Nothing, True)

                        Call FnTaskGroup(ds, "CBOAcctCyID", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Call FnTaskGroup(ds, "CKLChargeId", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", CChar("y"), CChar("y"), CChar("n"), CChar("n"), CChar("n"), Nothing, True)
                        Else
                            ' These calls pass one-letter strings where the other calls use CChar;
                            ' the strings convert to the same Char values, so the rows come out
                            ' alike.
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", CChar("y"), "n", Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                            Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        End If
                    End If
                ElseIf strDesc = "HideMemDet" Then
                    Call FnTaskGroup(ds, "TXTAltID", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", CChar("y"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", CChar("y"), CChar("n"), CChar("y"), CChar("y"), CChar("n"), Nothing, True)

                    Call FnTaskGroup(ds, "TXTRepatriateCountry", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "TXTPlaceOfLanding", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)

                    Call FnTaskGroup(ds, "CBOAcctCyID", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "TXTConstituent", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)
                    Call FnTaskGroup(ds, "CKLChargeId", CChar("y"), CChar("n"), CChar("n"), CChar("y"), CChar("n"), Nothing, True)

                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
#Region "ScrXmlSchema"
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
#End Region
#Region "ScrXmlCaption"
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property
#End Region
#Region "Function FnSeqNoGen()"
        ''' <summary>
        ''' Returns the next value of the sequence named by Purpose. If the sequence has no current
        ''' value, it is set up first and the first value is taken with the given prefix and suffix.
        ''' Otherwise the next value is taken for strlocation without them. In both cases the result
        ''' is the Value column of row 0 of the returned XML.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim value, s1 As String
                With objseq
                    value = .GetCurrentValue(strUnqID, Purpose, "")
                    If value = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        s1 = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return objTDll.FnXMLToDS(s1, "").Tables(0).Rows(0).Item("Value")
                    Else
                        s1 = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(s1, "").Tables(0).Rows(0).Item("Value")
                    End If
                End With
            Catch
                Throw
            End Try
        End Function

#End Region
#Region "Function FnTaskGroup()"
        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow True it targets the index
        ''' one past the last row and adds a row there, so a table of three rows gets a fourth at
        ''' index 3. With False it overwrites the last row, and an empty table then has no row to
        ''' write. Omitted flags are the null Char and are stored as empty strings, and a Nothing or
        ''' empty FocusToCtlID also stores an empty string.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim IntRow As Integer

                Dim dRow As DataRow
                IntRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    IntRow = IntRow + 1
                    ' With IsNewDataRow True the row count always equals the target index, so this
                    ' test holds and a row is always added.
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= IntRow Then
                        dRow = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dRow)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("CTLID") = CtlID
                ' Nothing for a Char parameter is Chr(0), so comparing with Nothing tests whether
                ' the flag was supplied.
                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("ENABLE") = ""
                End If
                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("VISIBLE") = ""
                End If
                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("READONLY") = ""
                End If
                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("ROWHIDE") = ""
                End If
                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("CLEARCTL") = ""
                End If
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRow).Item("FOCUSTOCTRL") = ""
                End If

            Catch
                Throw
            End Try
        End Function
#End Region
#Region "Function FnSetAutoNum()"
        ''' <summary>
        ''' Takes the next value for strPurpose and the branch and writes it back through
        ''' SetNextValue. It returns the value from that call when its Changed column is not "0",
        ''' and otherwise the value first taken. Nothing is returned when the first result has no
        ''' table or no rows.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsAutoNum, dsUpdAutoNum As New DataSet
                With objseq
                    dsAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsAutoNum.Tables.Count > 0 Then
                        If dsAutoNum.Tables(0).Rows.Count > 0 Then
                            Dim intAutoNo As String
                            intAutoNo = dsAutoNum.Tables(0).Rows(0).Item("Value")
                            dsUpdAutoNum = objTDll.FnXMLToDS(.SetNextValue(strUnqID, intAutoNo, strPurpose, "", strBrID), "")
                            If dsUpdAutoNum.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                intAutoNo = dsUpdAutoNum.Tables(0).Rows(0).Item("Value")
                            End If
                            Return intAutoNo
                        End If
                    End If

                End With
            Catch
                Throw
            Finally

            End Try
        End Function

#End Region
#Region "Function FnGetAutoNum()"
        ''' <summary>
        ''' Reads the next value for strPurpose and the branch without writing anything back. It
        ''' returns nothing when the result has no rows and expects the result to hold at least one
        ''' table.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsAutoNum, dsUpdAutoNum As New DataSet
                With objseq
                    dsAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsAutoNum.Tables(0).Rows.Count > 0 Then
                        Dim intAutoNo As String
                        intAutoNo = dsAutoNum.Tables(0).Rows(0).Item("Value")
                        Return intAutoNo
                    End If

                End With
            Catch
                Throw
            Finally

            End Try
        End Function

#End Region
#Region "Function FnAssignAddsToDS()"
        ''' <summary>
        ''' Parses one address in attribute-format XML and adds bookkeeping columns to its ITEMDET
        ''' table according to the operation. For "NC", "GC" and "A", FnChkApprv decides: status "0"
        ''' marks the address approved by "Auto" at AccessdDt. Other statuses mark it pending for
        ''' "NC" and "GC", but approved without an approver for "A". These three also set purpose,
        ''' ID and sub-ID, while "MC" only records the modifier and time. CRTDBY and CRTDDT are set
        ''' for every operation, and the table is returned in attribute format.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim dsaddrs As New DataSet
                Dim strAddrs As String
                Dim strMsgIDs() As String
                Dim strDt As String
                Dim valuedt As New DataTable
                ReDim strMsgIDs(2)

                dsaddrs = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    strMsgIDs = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strMsgIDs(0) = "0" Then
                        Call FnAssignToDS(dsaddrs, "LSTAPPRVDBY", "Auto", "ITEMDET")

                        Call FnAssignToDS(dsaddrs, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "REJECT", "N", "ITEMDET")

                        Call FnAssignToDS(dsaddrs, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' FnAssignToDS never writes an empty value, so these blanks only add the
                        ' column when it is missing and leave any existing value in place.
                        Call FnAssignToDS(dsaddrs, "LSTAPPRVDBY", "", "ITEMDET")

                        Call FnAssignToDS(dsaddrs, "LSTAPPRVDDT", "", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "APPROVE", "N", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "REJECT", "", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    Call FnAssignToDS(dsaddrs, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(dsaddrs, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(dsaddrs, "SUBID", SubID, "ITEMDET")

                ElseIf Oprtn = "MC" Then
                    Call FnAssignToDS(dsaddrs, "LSTMODBY", AccessdBy, "ITEMDET")
                    Call FnAssignToDS(dsaddrs, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    strMsgIDs = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strMsgIDs(0) = "0" Then
                        Call FnAssignToDS(dsaddrs, "LSTAPPRVDBY", "Auto", "ITEMDET")

                        Call FnAssignToDS(dsaddrs, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        Call FnAssignToDS(dsaddrs, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dsaddrs, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    Call FnAssignToDS(dsaddrs, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(dsaddrs, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(dsaddrs, "SUBID", SubID, "ITEMDET")

                End If
                Call FnAssignToDS(dsaddrs, "CRTDBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsaddrs, "CRTDDT", AccessdDt, "ITEMDET")
                strAddrs = objTDll.FnXMLInAttrFrmt(dsaddrs)
                Return strAddrs
            Catch
                Throw
            End Try
        End Function
#End Region
#Region "Function FnAssignToDS()"
        ''' <summary>
        ''' Sets one named column in the table named TblNumber; every call here passes ITEMDET. A
        ''' new column is added as string and filled on every row, while an existing column is set
        ''' on row 0 only. An empty ItmVal is never written, so it cannot clear a value. For
        ''' example, a table with rows R0 and R1 and no APPROVE column gets "Y" on both rows, and a
        ''' later "N" changes only R0.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try

                Dim i As Int32
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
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
                Throw
            End Try
        End Function
#End Region
#Region "Function FnAssignToDSAdd()"
        ''' <summary>
        ''' Adds a string column to the first table and sets it on row 0. DataColumnCollection.Add
        ''' throws a DuplicateNameException when the column already exists, so this works only for
        ''' new columns, and row 0 must exist.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
#Region "Function FnAssignToDSApp()"
        ''' <summary>
        ''' Works like FnAssignToDS but writes the value into every row even when the column already
        ''' exists. The column is found by comparing each column name with strItmName and is added
        ''' as string when absent. Empty values are skipped, so existing cells stay as they were.
        ''' StrTblNum is used as a table name.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim blnColFlg As Boolean = False
            Try

                Dim i, j As Integer

                For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                        blnColFlg = True
                        Exit For

                    End If

                Next

                If blnColFlg = False Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If

                For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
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
