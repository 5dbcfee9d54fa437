' Handles a screen's server requests. Each public entry point parses the posted XML into datasets
' and event variables through FnAssgnEvToStr, opens a connection keyed by strUnqID, acts on the
' operation tag or control name, and returns a string array whose element 1 is the screen XML
' rebuilt with the accumulated messages. FnSetToDB runs the monthly pay process after demand and
' prior-month checks, saves drafts, and approves or rejects records. FnFetchFrmDB loads pay
' figures and FnDeleteFrmDB removes a customer. FntaskMember, Fntask and FnTaskGroup fill
' TBLOMTASK rows that describe control states. All state lives in instance fields, so overlapping
' calls on one instance would overwrite each other's values.
#Region " Imports "

#End Region

Namespace OM_CustInfo
    ''' <summary>
    ''' Most entry points return a two-element string array: element 0 is a status, where "-1" marks
    ''' success and "0" or "1" a failure or validation stop, and element 1 is the screen XML. The
    ''' XML comes from FuncSetXMLString, which merges the event variables, a dataset and the message
    ''' XML in strerrmsg.
    ''' </summary>
    Public Class OM_PayProcess
        ''' <summary>
        ''' Supplies the connection string through GetCnStr. FnAssgnEvToStr reads it on every
        ''' request before any connection is opened.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Only receives ScrXmlSchema and ScrXmlCaption, in the E branch of FnSetToDB and the V
        ''' branch of FnFetchFrmDB. No method of it is called here.
        ''' </summary>
        Dim objBL As New WELNONO.BL_CustInfo.clsBL_CustomerMaster
        REM  DAL Component Out Parameters and variables
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Carries the database calls for the pay process checks, pay fetch and customer master
        ''' updates. Every call takes strUnqID so that it runs on the connection objtxn opened under
        ''' that key.
        ''' </summary>
        Dim objdal As New WELNONO.DAL_CustInfo.clsDAL_PayProcess
        ''' <summary>
        ''' Used only by FnRtnListItem, which calls FuncInitComp before asking it for list items.
        ''' </summary>
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Refilled from the request XML by FuncGetXMLString at each entry point. Most responses
        ''' are serialised from it, so edits made to its rows reach the client.
        ''' </summary>
        Dim dsRtn As New DataSet
        Dim dsBy As New DataSet
        ''' <summary>
        ''' Converts between DataSet and XML. It also switches grid XML between attribute and
        ''' element layout and reads localized message text by resource ID and language.
        ''' </summary>
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        ''' <summary>
        ''' Event variables parsed from the request, such as evUsrId and evOprtnTag.
        ''' FnRtnEntColValue reads them and FuncSetXMLString writes them back into each response.
        ''' </summary>
        Dim ColnEntVar As Collection()

        ''' <summary>
        ''' Operation tag from evOprtnTag. It selects the branch in FnSetToDB and FnFetchFrmDB, and
        ''' it is passed to the data layer as the operation.
        ''' </summary>
        Dim strOPRTN As String
        ''' <summary>
        ''' Key for the connection and transaction held by objtxn. Every objtxn, objdal and objuna
        ''' call in one request must use the same value, or it would reach a different connection.
        ''' </summary>
        Dim strUnqID As String
        ''' <summary>
        ''' Screen key passed to the draft and unauthorized-record calls. FnSetToDB and FnFetchFrmDB
        ''' take it from TBLCONTROL.EmpNo, while FnDeleteFrmDB builds it as BrId joined to CusID
        ''' with "|".
        ''' </summary>
        Dim strScrMnVal As String
        ''' <summary>
        ''' Message resource ID chosen by the approval branch of FnSetToDB. It is cleared before
        ''' FnApprove, so an unknown approval code adds no message.
        ''' </summary>
        Dim strMsgID As String
        Dim StrFldNm As String 'Used In Data Access Component
        Dim StrtblNm As String 'Used In Data Access Component
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        Dim mode As String
        ''' <summary>
        ''' Connection string taken from objBbkConfig in FnAssgnEvToStr and passed to
        ''' FuncCreateConnection.
        ''' </summary>
        Dim strconn As String
        Dim strPrdId As String
        Dim StrDispFld As String
        Dim strCusId As String
        Dim StrMsgParam As String
        Dim strscreenxml As String
        Dim StrOprBrId As String

        ''' <summary>
        ''' Request dataset filled by FnAssgnEvToStr. FnFetchFrmDB and FnDeleteFrmDB answer from it,
        ''' and the GF branch saves it as the draft body.
        ''' </summary>
        Dim ds As New DataSet

        ''' <summary>
        ''' Shared result array for FnSetToDB and FnFetchFrmDB. As a field it keeps its values
        ''' between calls on the same instance.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String

        ''' <summary>
        ''' Hold the Boolean results of FuncCreateConnection and FuncBeginTransaction.
        ''' </summary>
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean
        ''' <summary>
        ''' Set to "Y" right after a transaction is begun in FnSetToDB and back to "N" after each
        ''' commit or rollback. The Finally block rolls back only while it is still "Y", which
        ''' happens when an exception escapes mid-branch.
        ''' </summary>
        Dim strtxnflag As String


        ''' <summary>
        ''' Message XML built up with FuncAppendMessage and handed to FuncSetXMLString for the
        ''' response. Some failure paths replace it with the message text returned by the data
        ''' layer.
        ''' </summary>
        Dim strerrmsg As String
        Dim strerrmsg1 As String

        ''' <summary>
        ''' Browser language from evUsrBrwLang. Every FNReadResource call uses it to pick the
        ''' message text.
        ''' </summary>
        Dim strlang As String
        Dim DsSel As New DataSet
        ''' <summary>
        ''' Result of FnFetchChrgeID. Element 0 is compared numerically with -1 and element 1 holds
        ''' the charge rows as XML.
        ''' </summary>
        Dim strChargeID(2) As String
        Dim dss As New DataSet
        Dim dsdraft As New DataSet
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        ''' <summary>
        ''' Charge rows for the chosen product. FnCallFrmUIEvent joins them into the ChargeId field.
        ''' </summary>
        Dim dsChrgTmp As New DataSet
        Dim strScrID As String
        Dim dsnew As New DataSet
        ''' <summary>
        ''' Status array returned by most data-layer calls, where "-1" marks success. Later calls in
        ''' the same method reuse and overwrite it.
        ''' </summary>
        Dim strLclRet(2) As String
        ''' <summary>
        ''' Result of FnApprove. Element 0 is a code from "1" to "5" that selects the approval
        ''' sub-branch, and element 1 holds the approved record as XML.
        ''' </summary>
        Dim strAppRet(2) As String
        Dim DsObj As New DataSet
        ''' <summary>
        ''' Address XML taken from the approved record, reshaped from attribute to element layout
        ''' before it is copied row by row.
        ''' </summary>
        Dim dsAddRef As New DataSet
        ''' <summary>
        ''' Single-row ITEMDET table that receives one address row at a time before it is tagged and
        ''' serialised.
        ''' </summary>
        Dim dsAdd As New DataSet
        Dim dradd As DataRow
        Dim stradd As String
        Dim dsDesc As New DataSet
        Dim DRW As DataRow
        ''' <summary>
        ''' Stores the address XML built during approval through FuncSetToDB.
        ''' </summary>
        Dim objadd As New DAL_Address
        Dim dssnew As New DataSet
        ''' <summary>
        ''' Approval result parsed from FnApprove. Cell (0,0) holds the stored screen XML, and each
        ''' further column holds a value copied as a column into the rebuilt tables.
        ''' </summary>
        Dim dssupd As New DataSet
        Dim strchecksum As String
        Dim dsreturn As New DataSet
        Dim strCrtdDtTime As String
        Dim StrBrId As String
        Dim strCrtdBy As String
        ''' <summary>
        ''' Draft or record key read from TBLCONTROLDEF.HDU_PK_ID. The GF branch uses it to update
        ''' the matching draft.
        ''' </summary>
        Dim strPKID As String
        Dim StrChrgId As String
        Dim StrMnuId As String
        Dim SelectedItems As String
        Dim StrSelChkLstItems() As String
        ''' <summary>
        ''' Handles approval, rejection and removal of unauthorized records, keyed by menu ID,
        ''' screen key and branch.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim strTblName As String
        ''' <summary>
        ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
        ''' </summary>
        Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Owns the connections and transactions, keyed by strUnqID. Each entry point opens a
        ''' connection through it and closes it in its Finally block.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' Commit flag. It starts at "-1" (commit) in FnSetToDB and FnDeleteFrmDB, and any failing
        ''' step sets it to "0", which forces a rollback at the end of the branch.
        ''' </summary>
        Dim StrCommitFld As String
        Dim strapprove As String
        ''' <summary>
        ''' inti is the loop index in FnCallFrmUIEvent's charge loop. IntVald indexes the
        ''' child-error rows in FnDeleteFrmDB.
        ''' </summary>
        Dim inti, IntVald As Integer

        Private _ParentMnuId As String
        ''' <summary>
        ''' Schema passed to every FuncGetXMLString call, so callers set ScrXmlSchema before any
        ''' entry point runs.
        ''' </summary>
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        Private strScrChangXML As String
        ''' <summary>
        ''' Caption XML used to put field captions into validation messages and passed to the
        ''' customer-master update.
        ''' </summary>
        Private _ScrXmlCaption As String

        Private _ParentScrId As String


        ''' <summary>
        ''' Does no setup: the fields are built by their declarations, and the schema and caption
        ''' arrive later through the properties.
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Parses the request, checks that a connection can be opened, and returns "-1" with the
        ''' screen XML. The local ds shadows the field, so FnAssgnEvToStr fills only this local
        ''' dataset and the field ds keeps whatever an earlier call left.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim ds As New DataSet
                Dim StrArrInitPage(2) As String
                ds.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' Parses the same XML a second time into dsRtn, which is the dataset sent back
                ' below.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' Opens a connection and closes it at once, with no database work in between.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncCloseConnection(strUnqID)
                StrArrInitPage(0) = "-1"
                StrArrInitPage(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrArrInitPage
            Catch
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

        ''' <summary>
        ''' Must run first in each entry point: it parses the XML into dsEvt and ColnEntVar, then
        ''' loads the connection string and the event values into fields. Every later objtxn call
        ''' depends on strUnqID, which is set here.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEvt As DataSet)
            Try
                ' The parse fills the ColnEntVar field directly rather than the Coln parameter.
                ' The callers pass ColnEntVar, so both refer to the same collection.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEvt, strerrmsg, _ScrXmlSchema)
                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The key joins user, menu and time, with spaces removed. For example, evUsrId
                ' "U7", menu "M3" and a time value "T 1 2" give "U7M3T12". Two requests with the
                ' same user, menu and time would share a key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Saves the screen according to the operation tag. NC and GC insert the customer master, E
        ''' runs the pay process, MC only echoes the screen, NF and GF save drafts, A approves and R
        ''' rejects. Branches either return early or fall through to the shared response at the end.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Dim Year As String
                Dim month As String
                Dim i, j, ProcIDs, intAddCol As Integer
                Dim Autonum As String
                Dim ShareType As String
                Dim strShareType As String
                Dim strCurCusID As String
                Dim strAddRef As String
                Dim strAddCusID As String
                Dim dsGrid As New DataSet
                Dim dsDesc As New DataSet
                Dim dsAddAp As New DataSet
                Dim dsConst As New DataSet
                Dim CusType As String = "0"

                ' Reset because the field survives from an earlier call on the same instance.
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' TBLCONTROLDEF and TBLCONTROL come from this second parse into dsRtn. The field
                ' ds filled by FnAssgnEvToStr is used separately, by GF and the child-approval
                ' check.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' TBLCONTROLDEF must carry HDU_PK_ID, and TBLCONTROL must carry EmpNo (the screen
                ' main value), Year and month, for every operation. All are read before the tag
                ' is examined.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")

                ' Name of the first table. The approval branch uses it to look up the CusID
                ' caption for message P010.
                strTblName = dsRtn.Tables(0).TableName

                Year = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
                month = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")

                ' The connection stays open until the Finally block. Only NF, GF, A and R begin a
                ' Serializable transaction on it; the other branches call commit or rollback
                ' through objtxn without a begin in this method.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Sends all of dsRtn as XML to FuncCus_sInsCusMst. A "-1" status commits with
                ' message P020; anything else rolls back and appends P006 text under ID P020.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    Dim strMis As String
                    strMis = objTDll.FnDSToXML(dsRtn)

                    strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, strMis)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "E" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' A status other than "-1" skips the whole run and falls through to the shared
                    ' response.
                    strLclRet = objdal.FnCheckSSLDmd(strUnqID, month, Year)
                    If strLclRet(0) = "-1" Then
                        Dim dss As New DataSet
                        dss = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Reads the first cell of the first row. "No" means no demand exists for
                        ' the month and the run stops with a message; any other value goes on to
                        ' the pay process check.
                        If dss.Tables(0).Rows(0).Item(0) = "No" Then
                            StrRet(0) = "-1"
                            Dim strSSL As String
                            strSSL = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>SSLDemand Not yet Raised For This Month</MSGVALUE></Process></ERRMSG>"
                            objtxn.FuncCommitTransaction(strUnqID)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strSSL)
                            Return StrRet
                        Else
                            strLclRet = objdal.FnCheckPayProc(strUnqID, month, Year)
                            If strLclRet(0) = "-1" Then
                                Dim strPay As New DataSet
                                strPay = objTDll.FnXMLToDS(strLclRet(1), "")
                                ' With no rows, no branch runs and control falls through to the
                                ' shared response at the end of the method.
                                If strPay.Tables(0).Rows.Count > 0 Then

                                    ' The first cell is a state code: "PN" stops because the
                                    ' previous month is not calculated, "CY" stops because this
                                    ' month is done, and any other value runs FnExecPayProc.
                                    If strPay.Tables(0).Rows(0).Item(0) = "PN" Then
                                        StrRet(0) = "-1"
                                        Dim strPP As String
                                        strPP = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>PayProcess Not Calculated For Previous Month</MSGVALUE></Process></ERRMSG>"
                                        objtxn.FuncCommitTransaction(strUnqID)
                                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strPP)
                                        Return StrRet
                                    ElseIf strPay.Tables(0).Rows(0).Item(0) = "CY" Then
                                        StrRet(0) = "-1"
                                        Dim strPay1 As String
                                        strPay1 = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>PayProcess Already Calculated For This Month</MSGVALUE></Process></ERRMSG>"
                                        objtxn.FuncCommitTransaction(strUnqID)
                                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strPay1)
                                        Return StrRet
                                    Else

                                        ' Success is judged by the returned XML having at least
                                        ' one row. With no rows, control falls through to the
                                        ' shared response without a commit here.
                                        strLclRet = objdal.FnExecPayProc(strUnqID, month, Year)
                                        Dim dsSal As New DataSet
                                        dsSal = objTDll.FnXMLToDS(strLclRet(1), "")
                                        If dsSal.Tables(0).Rows.Count > 0 Then
                                            StrRet(0) = "-1"
                                            strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>PayProcess Calculated Successfully </MSGVALUE></Process></ERRMSG>"
                                            objtxn.FuncCommitTransaction(strUnqID)
                                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                                            Return StrRet
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If

                ElseIf strOPRTN = "MC" Then
                    ' The MC branch writes nothing to the database. It returns dsRtn and the
                    ' current messages in StrRet, leaving StrRet(0) as it stood.
                    Dim str1 As String
                    str1 = objTDll.FnDSToXML(dsRtn)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "NF" Then
                    ' Inserts a draft row holding the whole dsRtn XML under menu, screen key and
                    ' branch. The result is P005 on success or E001 on failure, then a commit or
                    ' rollback.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"

                    strscreenxml = objTDll.FnDSToXML(dsRtn)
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

                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        ' The flag is reset after both commit and rollback so that the Finally
                        ' block does not roll back a second time.
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If


                ElseIf strOPRTN = "GF" Then
                    ' Updates the draft keyed by strPKID. Unlike NF, it stores the XML of the
                    ' field ds rather than dsRtn.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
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
                    ' Approval. FnApprove returns a code: "1" applies the stored record, "2" adds
                    ' P014, "3" adds P007 and rolls back, "4" runs the child approval check, and
                    ' "5" adds P008 and rolls back. Any other code leaves strMsgID empty and
                    ' commits.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    strMsgID = ""
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)

                    If strAppRet(0) = "1" Then
                        Dim DsSpAcc As New DataSet
                        ' Cell (0,0) of the approval result is the stored screen XML. It is parsed
                        ' into DsSpAcc and copied to dsnew, which becomes the record written
                        ' below.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")

                        DsSpAcc = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                        dsnew = DsSpAcc.Copy
                        ' Starts at column 1 because column 0 is the stored XML itself. Each other
                        ' column is added to CUS_tCusMst with its value, which FnAssignToDSApp
                        ' writes only when the value is not empty.
                        For ProcIDs = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(ProcIDs).ToString, dssupd.Tables(0).Rows(0).Item(ProcIDs), "CUS_tCusMst")
                        Next

                        'AP process for Dependent Detl
                        Dim strDepnd As Object
                        ' The dependent grid is stored as attribute-style XML inside one field. It
                        ' is converted to element style, its table renamed ITEMDET, given the same
                        ' approval columns, and converted back into the field.
                        strDepnd = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                        If strDepnd <> "" Then
                            dsGrid = objTDll.FnXMLToDS(strDepnd, "")
                            If dsGrid.Tables.Count > 0 Then
                                If dsGrid.Tables(0).Rows.Count > 0 Then
                                    strDepnd = objTDll.FnXMLInEltFrmt(dsGrid)
                                    dsGrid = objTDll.FnXMLToDS(strDepnd, "")
                                    dsGrid.Tables(0).TableName = "ITEMDET"
                                    For ProcIDs = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDSApp(dsGrid, dssupd.Tables(0).Columns(ProcIDs).ToString, dssupd.Tables(0).Rows(0).Item(ProcIDs), "ITEMDET")
                                    Next
                                    dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsGrid)
                                End If
                            End If
                        End If

                        'AP process for Description
                        Dim strDesc As Object
                        ' The description grid goes through the same round trip as the dependent
                        ' grid, but without the table and row count checks, so an empty grid XML
                        ' that is not blank would reach Tables(0) directly.
                        strDesc = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                        If strDesc <> "" Then
                            dsDesc = objTDll.FnXMLToDS(strDesc, "")
                            strDesc = objTDll.FnXMLInEltFrmt(dsDesc)
                            dsDesc = objTDll.FnXMLToDS(strDesc, "")
                            dsDesc.Tables(0).TableName = "ITEMDET"
                            For ProcIDs = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(dsDesc, dssupd.Tables(0).Columns(ProcIDs).ToString, dssupd.Tables(0).Rows(0).Item(ProcIDs), "ITEMDET")
                            Next
                            dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsDesc)
                        End If

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim strApply As String = "N"
                        Dim strDelay As String = "Y"
                        ' The customer ID is rebuilt as share-type letter, branch, constitution
                        ' letter, CusType and AutoNum. For example, ShrType "BS", BrID "7",
                        ' ConstType "Individual" and AutoNum "123" give "B" & "007" & "I" & "0" &
                        ' "123" = "B007I0123".
                        strCurCusID = dsRtn.Tables(0).Rows(0).Item("CusId")
                        Autonum = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                        ' The constitution type comes from the database by ConstCode. "Individual"
                        ' maps to "I", "Institution" to "N" and any other value to "T".
                        dsConst = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")), "")
                        ShareType = dsConst.Tables(0).Rows(0).Item("ConstType")

                        If ShareType = "Individual" Then
                            strShareType = "I"
                        ElseIf ShareType = "Institution" Then
                            strShareType = "N"
                        Else
                            strShareType = "T"
                        End If
                        StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                        ' Left-pads the branch to three characters: "7" becomes "007" and "12"
                        ' becomes "012". An empty value becomes "00", and three or more characters
                        ' stay as they are.
                        If Len(StrBrId) <= 1 Then
                            StrBrId = "00" & StrBrId
                        ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                            StrBrId = "0" & StrBrId
                        End If

                        Dim strCondCusID As String
                        strCondCusID = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")
                        ' "ASREP" and "ASINST" match in any letter case, but "BS" must match
                        ' exactly. Every other value gives "N".
                        If UCase(strCondCusID) = "ASREP" Or UCase(strCondCusID) = "ASINST" Then
                            strCondCusID = "A"
                        ElseIf strCondCusID = "BS" Then
                            strCondCusID = "B"
                        Else
                            strCondCusID = "N"
                        End If

                        Dim strCusIDMem As String

                        strCusIDMem = strCondCusID & StrBrId & strShareType & CusType & Autonum

                        ' When the rebuilt ID differs from the current CusId, it goes into
                        ' TBLCONTROL.NewCusID and message P010 is added. The CusID caption fills
                        ' both parameters and the new ID is appended to the text.
                        If strCurCusID.Trim <> strCusIDMem.Trim Then
                            dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = strCusIDMem.Trim
                            StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = objXMLMsg.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strCusIDMem)
                        End If


                        ' Approval date and user are stamped on the charge table only when a
                        ' charge is selected.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                        If SelectedItems <> "" Then
                            FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If

                        ' Writes the rebuilt record with apply "N" and delay "Y".
                        ' FnChkChildApproval then reads branch, product and account from the
                        ' request dataset ds and may turn strLclRet into a failure that carries
                        ' child-record messages.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strApply, strDelay, strOPRTN, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' On failure the method rolls back and returns strLclRet at once, with the
                        ' data layer's message embedded in the screen XML. The unauthorized record
                        ' and the addresses are left untouched.
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        End If
                        If strLclRet(0) = "-1" Then
                            ' The pending unauthorized record is removed only after the master
                            ' update succeeded, inside the same transaction.
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If

                        If strLclRet(0) = "-1" Then

                            ' The first TBLCONTROL column of the approved record holds address
                            ' XML. Each address row is copied into the single ITEMDET row, tagged
                            ' by FnAssignAddsToDS and appended to stradd.
                            dsAddAp = dsnew.Copy

                            strAddRef = dsAddAp.Tables("TBLCONTROL").Rows(0).Item(0)
                            If strAddRef <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                                strAddRef = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                                dsAdd = New DataSet
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For i = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    ' Columns are created only while copying row 0. Later rows
                                    ' overwrite the same single row column by column, so every
                                    ' address row must have the same column layout as the first.
                                    For j = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If i = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(j).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0)(j) = dsAddRef.Tables(0).Rows(i).Item(j)
                                    Next
                                    ' Approval columns are added on the first pass only. Because
                                    ' dsAdd keeps one row, those values persist for later rows,
                                    ' while address columns are overwritten each time.
                                    If i = 0 Then
                                        For intAddCol = 1 To dssupd.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(intAddCol).ToString, dssupd.Tables(0).Rows(0).Item(intAddCol), "ITEMDET")
                                        Next
                                    End If

                                    strAddRef = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    ' Tags the address with purpose "CUS", the current customer
                                    ' ID, sub-ID "1", creator and time, plus approval flags for
                                    ' the A operation.
                                    strAddCusID = FnAssignAddsToDS("CUS", strCurCusID, "1", strAddRef, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd = stradd & strAddCusID
                                Next
                                ' Each fragment arrives wrapped in its own NewDataSet element. For
                                ' example,
                                ' "<NewDataSet><a/></NewDataSet><NewDataSet><b/></NewDataSet>"
                                ' becomes "<NewDataSet><a/><b/></NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"

                                ' Saves every address in one call. A status other than "-1" marks
                                ' the whole approval for rollback.
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                        ' P003 is reported for a full success and E001 for any failed step.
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
                        ' Code 4 runs the data layer's child check on dsRtn, then
                        ' FnChkChildApproval. On failure it rolls back here and reports the error.
                        ' On success it removes the unauthorized record and selects message V040.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If strLclRet(0) <> "-1" Then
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
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            strMsgID = "V040"
                        End If
                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If

                    ' With no message ID chosen, the existing messages are kept unchanged.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"))
                    End If
                    ' Single commit or rollback point for the approval branch. The status returned
                    ' to the caller follows the commit flag rather than the approval code.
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
                    ' Rejection. FnReject runs first; only if it succeeds is the master updated
                    ' with apply "R" and delay "N". A failed reject passes its own status back to
                    ' the caller with E001.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    Dim strRej() As String
                    strRej = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If strRej(0) = "-1" Then
                        Dim strApp, strDelay1 As String
                        strApp = "R"
                        strDelay1 = "N"
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strApp, strDelay1, strOPRTN)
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
                        StrRet(0) = strRej(0)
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

                ' Shared response for every branch that did not return early, including the E
                ' branch paths that found no rows.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                ' Runs on every exit. A transaction left open by an exception is rolled back, and
                ' the connection is closed even after the early returns above.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Checks child records for the branch, product and account in ds on the business date. On
        ''' failure it sets strLclRet(0) to "0" and strLclRet(1) to the messages. Results flow
        ''' through the ByRef array; the function value itself is not set.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try
                Dim StrChildAppRet(2) As String
                Dim strBusDt, AcctID, strDepnd As String
                Dim i As Integer
                strBusDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' Overwrites the shared StrBrId and strPrdId fields as a side effect. Later code
                ' in the same request sees these values.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                AcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
                StrChildAppRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, AcctID, strBusDt)
                ' A failure already carried by strLclRet becomes the start of strerrmsg, so the
                ' child messages are appended after it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                Dim dsAppr As New DataSet
                If StrChildAppRet(0) = "0" Then


                    dsAppr = objTDll.FnXMLToDS(StrChildAppRet(1), "")
                    ' One message per failing child row. Each resource text gets the row's VALUE
                    ' as its parameter and is appended as an ERROR entry. strLclRet(1) ends up
                    ' holding all of them.
                    For i = 0 To dsAppr.Tables(0).Rows.Count - 1
                        strLclRet(0) = StrChildAppRet(0)
                        strerrmsg1 = objTDll.FNReadResource(dsAppr.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                        strDepnd = objXMLMsg.FnAssgnMsgParam(dsAppr.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsAppr.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", strDepnd)
                        strLclRet(1) = strerrmsg
                    Next


                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads data for the screen. For the V tag it copies one employee's pay figures for
        ''' TBLCONTROL's Year and month into TBLCONTROL of ds and returns them. Other tags only mark
        ''' the event task as ChkLstBoxLoad and echo dsRtn.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try

                Dim dsGenInfo As DataTable
                Dim dsCustDet As DataTable
                Dim dsAGri As DataTable
                Dim dsConstDet As DataTable
                Dim Perd As String
                Dim StrSetFetch As String

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' EmpNo serves as both the customer key and the screen key here.
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")

                Dim YR As String
                YR = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
                Perd = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' On "-1", the first row's pay components are copied field by field. On "0",
                    ' validation message V017 is returned with status "1". Any other status skips
                    ' both and still returns "-1".
                    strLclRet = objdal.FnFetchPayProc(strUnqID, strCusId, YR, Perd)
                    If strLclRet(0) = "-1" Then
                        Dim dsPayDet As New DataSet
                        Dim str1 As New DataSet
                        Dim ds1 As New DataSet
                        ds1 = objTDll.FnXMLToDS(strLclRet(1), "")
                        Dim contDate As DataRow
                        ' The target row is in the field ds filled by FnAssgnEvToStr, which is why
                        ' the responses in this branch serialise ds rather than dsRtn.
                        contDate = ds.Tables("TBLCONTROL").Rows(0)
                        contDate.Item("TotEar") = ds1.Tables(0).Rows(0).Item("TotEar")
                        contDate.Item("Basic") = ds1.Tables(0).Rows(0).Item("Basic")
                        contDate.Item("SpPay") = ds1.Tables(0).Rows(0).Item("SpPay")
                        contDate.Item("HRA") = ds1.Tables(0).Rows(0).Item("HRA")
                        contDate.Item("DA") = ds1.Tables(0).Rows(0).Item("DA")
                        contDate.Item("SplAllow") = ds1.Tables(0).Rows(0).Item("SplAllow")
                        contDate.Item("CCA") = ds1.Tables(0).Rows(0).Item("CCA")
                        contDate.Item("ConveyAllow") = ds1.Tables(0).Rows(0).Item("ConveyAllow")
                        contDate.Item("CashAllow") = ds1.Tables(0).Rows(0).Item("CashAllow")
                        contDate.Item("WashAllow") = ds1.Tables(0).Rows(0).Item("WashAllow")
                        contDate.Item("DeputAllow") = ds1.Tables(0).Rows(0).Item("DeputAllow")
                        contDate.Item("TotDedu") = ds1.Tables(0).Rows(0).Item("TotDedu")
                        contDate.Item("NetPay") = ds1.Tables(0).Rows(0).Item("NetPay")
                        contDate.Item("FestAdv") = ds1.Tables(0).Rows(0).Item("FestAdv")
                        contDate.Item("LIC") = ds1.Tables(0).Rows(0).Item("LIC")
                        contDate.Item("GrpIns") = ds1.Tables(0).Rows(0).Item("GrpIns")
                        contDate.Item("RecDep") = ds1.Tables(0).Rows(0).Item("RecDep")
                        contDate.Item("Pf") = ds1.Tables(0).Rows(0).Item("Pf")
                        contDate.Item("VolPF") = ds1.Tables(0).Rows(0).Item("VolPF")
                        contDate.Item("SSLPrin") = ds1.Tables(0).Rows(0).Item("SSLPrin")
                        contDate.Item("SSLInt") = ds1.Tables(0).Rows(0).Item("SSLInt")
                        contDate.Item("HBA1") = ds1.Tables(0).Rows(0).Item("HBA1")
                        contDate.Item("HBA2") = ds1.Tables(0).Rows(0).Item("HBA2")
                        contDate.Item("HBA3") = ds1.Tables(0).Rows(0).Item("HBA3")
                        contDate.Item("HBA4") = ds1.Tables(0).Rows(0).Item("HBA4")
                        contDate.Item("HBAInt") = ds1.Tables(0).Rows(0).Item("HBAInt")
                        contDate.Item("VechAdv") = ds1.Tables(0).Rows(0).Item("VechAdv")
                        contDate.Item("ScrInt") = ds1.Tables(0).Rows(0).Item("ScrInt")
                        contDate.Item("Quarters") = ds1.Tables(0).Rows(0).Item("Quarters")
                        contDate.Item("IncTax") = ds1.Tables(0).Rows(0).Item("IncTax")
                        contDate.Item("OtherRec") = ds1.Tables(0).Rows(0).Item("OtherRec")

                    ElseIf strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"))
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
                ' The event variable is changed before serialising so that the response carries
                ' the new task name.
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

        ''' <summary>
        ''' Deletes a customer master record. It checks whether the record is approved, checks child
        ''' records when it is, removes unauthorized copies and then deletes the master, all in one
        ''' Serializable transaction. The returned status comes from the commit flag and the message
        ''' from Retarr(1).
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' True while the transaction is open. Set after the begin and cleared after the commit
            ' or rollback, so the Finally block rolls back only when an exception escaped.
            Dim Msg1 As Boolean
            Try
                Dim strAppchk, strMsg As String
                Dim Retarr(2), strRetColl(2) As String
                Retarr(0) = "-1"
                strRetColl(0) = "-1"

                Dim dsmsg As New DataSet
                Dim strAppDB As String
                strAppDB = "-1"
                StrCommitFld = "-1"




                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                StrBrId = ds.Tables(0).Rows(0).Item("BrId")
                strCusId = ds.Tables(0).Rows(0).Item("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The screen key joins branch and customer ID, for example "7" and "C100" give
                ' "7|C100". It is stored in TBLCONTROL with the menu ID before ds is serialised
                ' for FnDelCusMst.
                strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
                strTblName = ds.Tables(0).TableName
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ' The request XML is replaced by ds as edited above, so the delete call receives
                ' the added ScrMVal and MnuID values.
                strXml = objTDll.FnDSToXML(ds)

                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)

                Msg1 = True

                ' When this returns "-1", child records must be checked before deleting. Any other
                ' value skips the child check and goes straight to removal.
                strAppDB = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)

                If strAppDB = "-1" Then
                    Retarr = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                    If Retarr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    ' Each child row becomes a VALIDATION message with its VALUE as parameter.
                    ' Retarr is rebuilt every pass, so after the loop it holds all messages and
                    ' status "0", and nothing is deleted.
                    If Retarr(0) <> "-1" Then
                        dsmsg = objTDll.FnXMLToDS(Retarr(1), "")
                        For IntVald = 0 To dsmsg.Tables(0).Rows.Count - 1
                            strMsg = objTDll.FNReadResource(dsmsg.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                            strAppchk = objXMLMsg.FnAssgnMsgParam(dsmsg.Tables(0).Rows(IntVald).Item("VALUE"), strMsg)

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsmsg.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strAppchk)
                            Retarr(0) = "0"
                            Retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next

                    Else
                        ' Unauthorized copies are removed before the master row. If that fails,
                        ' the master delete is skipped and E001 is reported.
                        Retarr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If Retarr(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If Retarr(0) = "-1" Then

                            Retarr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                            If Retarr(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            If Retarr(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                                Retarr(0) = "-1"
                                Retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                strerrmsg = Retarr(1)
                                Retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If

                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                            ' Retarr(0) becomes "1" here, but the caller receives status "0" from
                            ' the commit flag.
                            Retarr(0) = "1"
                            Retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    Retarr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Retarr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If Retarr(0) = "-1" Then
                        Retarr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If Retarr(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If Retarr(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            Retarr(0) = "-1"
                            Retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Else
                            strerrmsg = Retarr(1)
                            Retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        Retarr(0) = "1"
                        Retarr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

                If StrCommitFld = "-1" Then

                    objtxn.FuncCommitTransaction(strUnqID)

                    Msg1 = False

                    strRetColl(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)

                    Msg1 = False

                    strRetColl(0) = "0"
                End If
                ' Only the message XML is taken from Retarr; the status was set from the commit
                ' flag above.
                strRetColl(1) = Retarr(1)

                Return strRetColl

            Catch
                Throw
            Finally
                If Msg1 Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Returns list items for the given purpose as dataset XML. Only "LCharge" adds a
        ''' parameter; other purposes pass empty parameter and argument collections.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim Parameters1, Arguments1 As New Collection
                Dim str As String

                Dim dsList As New DataSet

                FnAssgnEvToStr(strxml, ColnEntVar, ds)

                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then
                    ' The product ID falls back to "Manual" when the row is missing or the value
                    ' is DBNull. If the PrdID column itself is absent, strPrdId keeps the field
                    ' value left by an earlier call.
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
                    Parameters1.Add("@P_PrdID")
                    Arguments1.Add(strPrdId)

                End If
                ObjWELNONO.FuncInitComp()
                ' FuncInitComp runs before the list call, while the connection opened under
                ' strUnqID is still open. The Finally block closes it.
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Arguments1, Parameters1)
                str = objTDll.FnDSToXML(DsObj)

                Return str
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Reacts to a change in one screen control. TXTConstCode looks up the constitution and
        ''' resets control states, CBOCustomerType resets control states, and TXTPrdID validates the
        ''' product and loads its member type and charges. It returns strLclRet with the updated
        ''' screen XML.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim strvar(2) As String
                Dim lclDsChk As New DataSet

                ' Preset to success, so a control name that matches no branch returns "-1" and the
                ' unchanged screen.
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)


                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' BrID, PrdID, CusID and ConstCode must exist in row 0 of their tables for every
                ' control, not only for the ones that use them.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")

                Dim CusConst As Object
                CusConst = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")


                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                Dim indvnt As String
                Dim strConsttyp As String
                Dim AcctDesc As String
                Dim strMsg As String
                Dim strPrdMsg As String

                If CusConst <> "" And ctrlname = "TXTConstCode" Then
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, CusConst)
                    ' An empty result from the constitution lookup is treated as not found and
                    ' leads to the V002 message below.
                    If strLclRet(1) = "" Then strLclRet(0) = "0"

                    If strLclRet(0) = "-1" Then
                        lclDsChk = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Only "Individual" gives "I"; every other type gives "O", which Fntask
                        ' uses to hide the individual-only fields.
                        If lclDsChk.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            strConsttyp = "I"
                        Else
                            strConsttyp = "O"
                        End If

                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = lclDsChk.Tables(0).Rows(0).Item("ConstType")

                        ' FntaskMember must run before Fntask because it recreates TBLOMTASK,
                        ' which Fntask only appends to. The same order is kept in the other two
                        ' branches.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")

                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If

                        Fntask(dsRtn, "", strConsttyp)

                    Else

                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        ' The caption of the field is placed into the V002 text so the message
                        ' names the offending field.
                        StrMsgParam = objXMLMsg.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsg = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg)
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

                    Fntask(dsRtn, "", "I")
                End If

                If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                    If strLclRet(0) = "-1" Then
                        Dim DsData As New DataSet
                        ' Sets WhetherRepatriate and ShrType from the product's member type before
                        ' control states are built, because FntaskMember reads WhetherRepatriate.
                        DsData = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                        If DsData.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = DsData.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = DsData.Tables(0).Rows(0).Item("PrdShrtDesc")

                            ' Uses the constitution type stored earlier in ConstypeHdn, so the
                            ' constitution must have been chosen before the product for "I" to
                            ' result.
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                strConsttyp = "I"
                            Else
                                strConsttyp = "O"
                            End If

                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem", "")

                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem", "")
                            End If

                            Fntask(dsRtn, "", strConsttyp)

                        End If

                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)

                        ' The status string is converted to a number, so "-1" compares equal to
                        ' -1. A non-numeric status would raise an exception here.
                        If CType(strChargeID(0), Double) = -1 Then

                            ' ChargeId is cleared first so that a repeated product change does not
                            ' append to the previous list.
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""

                            ' Charge IDs are joined with "|" and replace any existing
                            ' ChargeId. Example: C1, C2 and C3 give "C1|C2|C3", while a single
                            ' row gives just its ID.
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1

                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                                End If
                            Next
                        End If
                        ' Success is reported whether or not charges were found.
                        strLclRet(0) = "-1"

                    Else

                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = objXMLMsg.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strPrdMsg = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strPrdMsg)
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If
                End If
                ' Element 1 is always replaced by the full screen XML, which embeds strerrmsg.
                ' This overwrites the bare message text set in the validation branches.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Appends TBLOMTASK rows for the individual-only controls. Modes "U" and "H" count as
        ''' read-only, and "AM" first adds rows for ConstCode and PrdID. The argument order is
        ''' enable, visible, read-only, row-hide and clear. The dataset is changed in place and
        ''' nothing is returned.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                Dim Msg_CUS As Boolean
                Msg_CUS = False
                If strmode = "U" Then

                    strmode = "ReadOnly"
                End If

                If strmode = "H" Then

                    strmode = "ReadOnly"
                End If

                If strmode = "AM" Then

                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
                End If
                ' Editable with "I": enabled and visible. Editable otherwise: disabled, hidden,
                ' row hidden. Read-only with "I": visible and read-only. Read-only otherwise:
                ' read-only with row hidden.
                If strmode <> "ReadOnly" Then

                    ' Expects TBLOMTASK to exist already in ds. Within this file FntaskMember
                    ' creates it when the customer type is Member or Non Member.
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

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds TBLOMTASK and adds rows for the member-only controls. "Mem" shows them,
        ''' "NonMem" hides them with their rows, and any other type leaves only the empty table.
        ''' Modes "U" and "H" make the shown controls read-only.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim Msg_CUS As Boolean

                Dim ColumnColln As DataColumnCollection
                Dim DRW As DataRow
                Msg_CUS = False
                ' Remove by name throws when the table is absent, so ds must already carry
                ' TBLOMTASK from the screen XML.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' A blank first row is added before the columns exist. FnTaskGroup calls with
                ' IsNewDataRow True append after it, so this row stays with an empty CTLID.
                DRW = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(DRW)
                ColumnColln = ds.Tables("TBLOMTASK").Columns
                With ColumnColln
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                Dim rdes As String
                rdes = ""
                If strCusType = "Mem" Then

                    rdes = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then

                    rdes = "HideMemDet"
                Else
                    rdes = ""

                End If

                If strmode = "U" Then

                    strmode = "ReadOnly"
                End If

                If strmode = "H" Then

                    strmode = "ReadOnly"
                End If
                If rdes = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then

                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                        ' Repatriation fields are shown only when WhetherRepatriate is exactly
                        ' "Yes"; otherwise they are hidden with their rows.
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
                ElseIf rdes = "HideMemDet" Then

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
        ''' Returns the next value of a sequence. An empty current value means the sequence is new:
        ''' it is initialised to start at 1 with step 1 and the prefix and suffix are used.
        ''' Otherwise the next value is drawn for strlocation. Both paths read "Value" from the
        ''' first row of the returned XML.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try

                Dim strLastVal, strNewVal As String
                With objseq
                    strLastVal = .GetCurrentValue(strUnqID, Purpose)
                    If strLastVal = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, , , , "")
                        strNewVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                        Return objTDll.FnXMLToDS(strNewVal, "").Tables(0).Rows(0).Item("Value")
                    End If
                    strNewVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNewVal, "").Tables(0).Rows(0).Item("Value")
                End With
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes one control-state row. With IsNewDataRow True a row is appended and filled; with
        ''' False the last existing row is overwritten. Each omitted flag is stored as an empty
        ''' string.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                    ByVal CtlID As String, _
                                    Optional ByVal yRnEnable As Char = Nothing, _
                                    Optional ByVal yRnVisible As Char = Nothing, _
                                    Optional ByVal yRnReadOnly As Char = Nothing, _
                                    Optional ByVal yRnRowHide As Char = Nothing, _
                                    Optional ByVal yRnClearCtl As Char = Nothing, _
                                    Optional ByVal FocusToCtlID As String = Nothing, _
                                    Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim DRW As DataRow
                Dim iRowIndex As Integer
                ' Example: with 3 rows and IsNewDataRow True, iRowIndex becomes 3, a fourth row is
                ' added and filled. With False, row 2 is overwritten. An empty table with False
                ' gives index -1 and fails.
                iRowIndex = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow Then
                    iRowIndex = iRowIndex + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= iRowIndex Then
                        DRW = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(DRW)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("CTLID") = CtlID

                ' An omitted Char parameter is Nothing, the zero character, so this test separates
                ' a passed flag from an omitted one.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ENABLE") = ""
                End If

                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("VISIBLE") = ""
                End If

                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("READONLY") = ""
                End If

                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("ROWHIDE") = ""
                End If

                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("CLEARCTL") = ""
                End If

                ' String comparison with Nothing also matches an empty string, so both give "".
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRowIndex).Item("FOCUSTOCTRL") = ""
                End If

            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Draws the next sequence value for the branch and records it with SetNextValue. When the
        ''' result's Changed field is not "0", the value it returns replaces the drawn one. With no
        ''' table or no row nothing is returned.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, _
                              ByVal strBrID As String)
            Try
                Dim ds1 As New DataSet
                Dim dsSeq1 As New DataSet
                Dim strSeq As String
                With objseq
                    ds1 = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If ds1.Tables.Count > 0 Then
                        If ds1.Tables(0).Rows.Count > 0 Then
                            strSeq = ds1.Tables(0).Rows(0).Item("Value")
                            dsSeq1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeq, strPurpose, "", strBrID), "")
                            If dsSeq1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strSeq = dsSeq1.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strSeq
                        End If
                    End If
                End With
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads the next sequence value for the branch without recording it, unlike FnSetAutoNum.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, _
                             ByVal strBrID As String)
            Try
                Dim ds1 As New DataSet
                Dim dsSeq1 As New DataSet
                Dim strSeq As String
                With objseq

                    ds1 = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If ds1.Tables(0).Rows.Count > 0 Then

                        strSeq = ds1.Tables(0).Rows(0).Item("Value")

                        Return strSeq
                    End If

                End With
            Catch
                Throw
            End Try
        End Function
#Region "Assign Adds Data"

        ''' <summary>
        ''' Tags every ITEMDET row of an address XML with audit and approval columns for the
        ''' operation and returns it in attribute layout. NC, GC and A also set PURPOSE, ID and
        ''' SUBID. Every operation sets CRTDBY and CRTDDT.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                        ByVal strAddsXml As String, ByVal AccessdDt As String, _
                        ByVal AccessdBy As String, ByVal Oprtn As String) As String

            Try
                Dim dsAdd As New DataSet
                Dim strXml As String
                Dim dtable As New DataTable
                Dim strArrA(2) As String
                dsAdd = objTDll.FnXMLToDS(strAddsXml, "")
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ' When FnChkApprv returns "0", rows are marked approved by "Auto" with the
                    ' access time. Otherwise they are left unapproved and flagged for editing.
                    strArrA = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strArrA(0) = "0" Then
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", "", "ITEMDET")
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

                    ' For A the rows are approved either way; only the "0" result also sets the
                    ' "Auto" approver and date.
                    strArrA = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strArrA(0) = "0" Then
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
                FnAssignToDS(dsAdd, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdd, "CRTDDT", AccessdDt, "ITEMDET")

                strXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                Return strXml
            Catch

                Throw
            End Try
        End Function
#End Region

        ''' <summary>
        ''' Adds a string column if the table lacks it, then writes the value into every row. The
        ''' table is looked up by name, and every call in this file passes "ITEMDET". An empty value
        ''' writes nothing, so a new column stays DBNull and an existing one keeps its values.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try
                Dim intcnt As Integer
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))

                    For intcnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(intcnt).Item(ItmName) = ItmVal.ToString
                    Next

                Else
                    For intcnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(intcnt).Item(ItmName) = ItmVal.ToString
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds the column without checking for it and writes only row 0, so the column must not
        ''' exist yet and the first table must have a row.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Same result as FnAssignToDS, but it looks for the column by scanning the column names.
        ''' The table is again found by name; the callers here pass CUS_tCusMst, ITEMDET or
        ''' CUS_tAcctCharges.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim Flg As Boolean
            Flg = False
            Try

                'Check whether the column is available in Dataset's Table
                Dim inti As Integer
                For inti = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(inti).ColumnName = strItmName Then
                        Flg = True
                        Exit For
                    End If
                Next
                If Not Flg Then DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))

                For inti = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    ' An empty value leaves the rows untouched, so approval columns whose value is
                    ' blank keep what the stored record had.
                    If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(inti).Item(strItmName) = strItmVal.ToString
                Next
            Catch
                Throw
            Finally
            End Try
        End Function


    End Class
End Namespace
