' Serves one data-entry screen on the server side. Each public entry point takes the screen's XML,
' parses it into DataSets and an entity-variable collection, opens a database connection keyed by
' a per-request ID, and runs the operation picked by the operation tag. It returns a string array
' whose element 0 is a status code and element 1 is the reply XML with any appended messages.
' FnSetToDB saves through FnInsPayMst, FnUpdatePayMst, drafts, approval and rejection;
' FnFetchFrmDB copies fetched columns such as Basic and NetPay into the screen row; FnDeleteFrmDB
' deletes through FnDelCusMst after child checks; FnCallFrmUIEvent reacts to control changes.
' Every entry point calls FnAssgnEvToStr first, because it fills the connection string, unique ID,
' language and operation tag that the later steps read. A data-layer status of "-1" is treated as
' success and leads to commit, and any other value leads to rollback.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_CustInfo
Imports WELNONO.DAL_WELNONO

Namespace OM_CustInfo
    ''' <summary>
    ''' All working values are class fields that every public method rewrites. Two overlapping calls
    ''' on one instance would overwrite each other's branch, unique ID, messages and return arrays,
    ''' so each call should finish before the next one starts.
    ''' </summary>
    Public Class OM_SuplBillupdation

        ''' <summary>
        ''' FnAssgnEvToStr reads the connection string from GetCnStr on every request, and objtxn
        ''' then opens the connection with that string.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config                'object for Connection String
        Dim objBL As New WELNONO.BL_CustInfo.clsBL_Billupdation
        Private objdraft As New DAL_Draft
        Private objdal As New clsDAL_SuplBillupdation
        Private ObjWELNONO As New clsWELNONO
        Private objTDll As New StrManip
        Private objWELNONOGEN As New clsWELNONOGEN
        Private objXMLMsg As New clsXMLMessage
        ''' <summary>
        ''' Connection and transaction object shared by all methods. Every Create, Begin, Commit,
        ''' Rollback and Close call passes strUnqID, so that key has to stay the same from opening a
        ''' connection to closing it within one call.
        ''' </summary>
        Private objtxn As New DAComCon                    'Create a DataAccess Connection Object
        Private objseq As New DAComCon_SeqCreator
        Private objuna As New TTUnAuthorized
        Private objadd As New DAL_Address

        ''' <summary>
        ''' Entity-variable collection that FuncGetXMLString fills from the incoming XML.
        ''' FnRtnEntColValue reads it, and FuncSetXMLString writes it back into every reply. Any
        ''' change made to it, such as evTaskName in FnFetchFrmDB, travels back to the caller.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String

        Private strScrChangXML As String
        Private _ScrXmlCaption As String
        Private _ParentScrId As String
        Private strCrtdBy As String
        Private StrMnuId As String
        Private strerrmsg1 As String
        Private SelectedItems As String
        Private StrChrgId As String
        Private strapprove As String
        Private strPKID As String
        Private StrBrId As String
        Private strchecksum As String
        ''' <summary>
        ''' Commit flag for the current operation. Methods reset it to "-1", any failing step sets
        ''' it to "0", and the final block commits only while it is still "-1".
        ''' </summary>
        Private StrCommitFld As String
        Private stradd As String
        Private strCrtdDtTime As String
        Private strerrmsg As String
        Private strlang As String
        Private strTblName As String
        ''' <summary>
        ''' Operation tag read from evOprtnTag. FnSetToDB and FnFetchFrmDB branch on it, and
        ''' FnAssignAddsToDS receives it to decide which audit columns to stamp.
        ''' </summary>
        Private strOPRTN As String
        ''' <summary>
        ''' Per-request key built in FnAssgnEvToStr from user, menu and date-time with spaces
        ''' removed. It names the connection and transaction inside objtxn.
        ''' </summary>
        Private strUnqID As String
        ''' <summary>
        ''' Screen key in the form branch|employee (or branch|customer when deleting). The draft and
        ''' unauthorised-record calls use it to find the pending record for this screen.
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
        ''' "Y" while a transaction that FnSetToDB began is still open. The Finally block of
        ''' FnSetToDB rolls back when it finds "Y", so each commit or rollback sets it back to "N".
        ''' </summary>
        Private strtxnflag As String
        Private strScrID As String

        Private tranmode1 As Boolean
        Private tranmode2 As Boolean
        ''' <summary>
        ''' Parsed copy of the incoming XML. Most replies are serialised from it, so values written
        ''' into it, such as TBLOMTASK rows or ChargeId, reach the screen.
        ''' </summary>
        Private dsRtn As New Data.DataSet
        Private dsBy As New Data.DataSet
        ''' <summary>
        ''' Dataset filled by FnAssgnEvToStr. FnFetchFrmDB writes fetched values into it and builds
        ''' its reply from it, while the GF draft branch serialises it instead of dsRtn.
        ''' </summary>
        Private ds As New DataSet
        Private DsSel As New DataSet
        Private dss As New DataSet
        Private dsdraft As New DataSet
        Private dsChrgTmp As New DataSet
        Private dsnew As New Data.DataSet
        Private DsObj As New DataSet
        Private dsAddRef As New DataSet
        Private dsAdd As New DataSet
        Private dsDesc As New DataSet
        Private dssnew As New DataSet
        Private dssupd As New DataSet
        Private dsreturn As New DataSet
        Private DRW As DataRow
        Private dradd As DataRow
        ''' <summary>
        ''' Declared with upper bound 2, so it has three slots; only slots 0 (status) and 1 (reply
        ''' XML) are filled. Because it is a field, each call returns the same array object, and a
        ''' caller that keeps a reference sees it change on the next call.
        ''' </summary>
        Private StrRet(2) As String

        Private StrUnRet(2) As String
        Private StrAddRet(2) As String
        Private StrRetLcl(2) As String
        Private strChargeID(2) As String
        Private Ret(2) As String
        Private RetDesc(2) As String
        ''' <summary>
        ''' Result array of the most recent data-layer call. It is reused across steps and, in
        ''' several paths, returned directly to the caller after its slot 1 is replaced with reply
        ''' XML.
        ''' </summary>
        Private strLclRet(2) As String
        Private strAppRet(2) As String
        Private StrSelChkLstItems() As String
        Private inti As Int32
        Private IntVald As Int32

        ''' <summary>
        ''' Builds the initial reply for the screen: it fills entity variables, parses the XML into
        ''' dsRtn, opens and closes a connection with the request key, and returns "-1" with dsRtn
        ''' serialised along with any messages.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim strInitDataName As New DataSet
                Dim StrRtn(2) As String
                strInitDataName.DataSetName = ("DETAIL")
                FnAssgnEvToStr(strXml, ColnEntVar, strInitDataName)
                ' The reply is built from dsRtn, not from strInitDataName, so this second parse is
                ' what supplies the returned tables.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncCloseConnection(strUnqID)
                StrRtn(0) = "-1"
                StrRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRtn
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
        ''' Must run before any other step of an entry point. It parses the XML into the given
        ''' dataset and ColnEntVar, then copies the connection string and the menu, user, date-time,
        ''' language, operation tag, branch and screen entity values into fields that later code
        ''' reads.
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

                ' The user, menu and date-time values are joined and their spaces removed. For
                ' example, "U1", "M10" and "X Y" give "U1M10X Y", which becomes "U1M10XY". Two
                ' requests with the same user, menu and date-time share this key.
                strUnqID = (strCrtdBy & StrMnuId & strCrtdDtTime)
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Save dispatcher keyed on strOPRTN. NC and GC insert, MC updates, NF and GF store a
        ''' draft, A processes an approval and R a rejection. The NC, GC and MC branches return
        ''' early; the others fall through to the common reply at the end. The Finally block closes
        ''' the connection on every path.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Dim Remarks, NewCusId, StrNewCuid As String, icnt As Integer, ccnt As Integer, int As Integer
                Dim dsdesc As New DataSet
                Dim dssel As New DataSet
                Dim Year, Month As String
                Dim struser As String

                Dim strXmls As String
                Dim stradd2 As String

                Dim VOthers As String = "0"
                ' Reset on entry because the field keeps its value from the previous call. Without
                ' the reset, an earlier failure would force a rollback here.
                StrCommitFld = "-1"
                Dim VEmpno As String
                Dim ConstType As String
                Dim sbsno As String

                'Set Value in Entity Variables from the incoming xml string
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' Branch, employee, draft key, year and month all come from row 0 of TBLCONTROL
                ' and TBLCONTROLDEF. A missing table or row throws here, before any data-layer
                ' call.
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId")
                VEmpno = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' Screen key used by the draft and approval calls. For example, BranchId "12" and
                ' EmpNo "E5" give "12|E5".
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                ' The first table's name is kept for the caption lookup that builds the P010
                ' message in the approval branch.
                strTblName = dsRtn.Tables.Item(0).TableName

                Year = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
                Month = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
                ' The connection is opened here and closed only in Finally, so the early returns
                ' below still release it.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' The whole dsRtn is serialised and passed with branch, employee, year and month.
                ' The status code picks both the message and whether to commit or roll back, and
                ' the method returns at once.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    strXmls = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objdal.FnInsPayMst(strUnqID, StrBrId, VEmpno, Year, Month, strXmls)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        ' On success the P020 resource text is appended; on failure the P006 text
                        ' is appended under the P020 ID.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If

                    ' The reply carries dsRtn unchanged plus the message just added; the data
                    ' layer's own XML in strLclRet(1) is not returned.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If

                If strOPRTN = "MC" Then
                    strXmls = objTDll.FnDSToXML(dsRtn)
                    ' Same flow as the insert branch but through FnUpdatePayMst; success appends
                    ' the P001 text.
                    strLclRet = objdal.FnUpdatePayMst(strUnqID, StrBrId, VEmpno, Year, Month, strXmls)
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
                    '*************************
                ElseIf strOPRTN = "NF" Then

                    ' NF and GF begin a Serializable transaction and set strtxnflag to "Y", so an
                    ' exception before commit is rolled back by Finally.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(dsRtn)
                    ' Stores the serialised screen as a draft keyed by menu, screen key and
                    ' operator branch, recording the creating user and time.
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then StrCommitFld = "0"

                    ' The message is chosen from the commit flag before the transaction ends, so
                    ' the reply reflects the draft call's result: P005 on success, E001 otherwise.
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                    ' Resetting strtxnflag to "N" after commit or rollback stops Finally from
                    ' rolling back a second time.
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                ElseIf strOPRTN = "GF" Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    ' The draft update serialises ds (from FnAssgnEvToStr) rather than dsRtn, and
                    ' it targets the draft row by strPKID taken from HDU_PK_ID.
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

                    '*************************

                ElseIf strOPRTN = "A" Then

                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    ' FnApprove returns a status code in slot 0. "1" runs the full approval below,
                    ' while "2" to "5" only pick a message and decide whether to commit. For "1",
                    ' slot 1 holds XML whose first row carries the saved screen XML in column 0
                    ' and audit values in the later columns.
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strAppRet(0) = "1" Then
                        Dim dsstr As New Data.DataSet
                        dssupd = objTDll.FnXMLToDS(strAppRet(1))
                        ' Column 0 of the approval row is itself screen XML. It is parsed into a
                        ' full dataset, and dsnew works on a copy of it.
                        dsstr = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                        dsnew = dsstr.Copy
                        ' Column 0 is skipped because it is the screen XML. Each later column is
                        ' added to CUS_tCusMst under its own name and its value written to every
                        ' row; empty values are not written.
                        For intcnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(intcnt).ToString(), dssupd.Tables(0).Rows(0).Item(intcnt), "CUS_tCusMst")
                        Next
                        Dim newGrid As Object
                        Dim dsnewGrid As New Data.DataSet
                        ' Detail_GrdXml holds a nested grid as XML. When it has rows, it is
                        ' converted to element format and parsed again, its first table is renamed
                        ' ITEMDET so FnAssignToDSApp can find it, the same audit columns are
                        ' stamped on every grid row, and the result is stored back in attribute
                        ' format.
                        newGrid = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                        If newGrid <> ("") Then
                            dsnewGrid = objTDll.FnXMLToDS(newGrid, "")
                            If dsnewGrid.Tables.Count > 0 Then
                                If dsnewGrid.Tables(0).Rows.Count > 0 Then
                                    newGrid = objTDll.FnXMLInEltFrmt(dsnewGrid)
                                    dsnewGrid = objTDll.FnXMLToDS(newGrid, "")
                                    dsnewGrid.Tables(0).TableName = "ITEMDET"
                                    For intcnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDSApp(dsnewGrid, dssupd.Tables(0).Columns(intcnt).ToString(), dssupd.Tables(0).Rows(0).Item(intcnt), "ITEMDET")
                                    Next
                                    dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnewGrid)
                                End If
                            End If
                        End If
                        'Add Values from Grid Ends
                        Dim newString As Object
                        ' The same audit stamping is applied to the Description_GrdXml grid of
                        ' CUS_tMemTypes. This block has no table or row count check, so a
                        ' non-empty value must parse into at least one table.
                        newString = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                        If newString <> ("") Then
                            dsdesc = objTDll.FnXMLToDS(newString, "")
                            newString = objTDll.FnXMLInEltFrmt(dsdesc)
                            dsdesc = objTDll.FnXMLToDS(newString, "")
                            dsdesc.Tables(0).TableName = "ITEMDET"
                            For intcnt As Integer = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(dsdesc, dssupd.Tables(0).Columns(intcnt).ToString(), dssupd.Tables(0).Rows(0).Item(intcnt), "ITEMDET")
                            Next
                            dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsdesc)
                        End If
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        Dim strUnath1 As String = "N"
                        struser = "Y"
                        Dim strConsType As String

                        ' From here VEmpno holds the customer ID from the first table of dsRtn. It
                        ' is compared with the new ID below and used as the key for the address
                        ' rows.
                        VEmpno = dsRtn.Tables(0).Rows(0).Item("CusId")
                        StrNewCuid = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                        Dim dsconst As New DataSet

                        ' The constitution text of ConstCode becomes one letter: "Individual"
                        ' gives I, "Institution" gives N, and any other text gives T. Only the
                        ' first returned row is read, so an empty result throws.
                        dsconst = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")))
                        strConsType = dsconst.Tables(0).Rows(0).Item("ConstType")

                        If strConsType = "Individual" Then
                            ConstType = "I"
                        ElseIf strConsType = "Institution" Then
                            ConstType = "N"
                        Else
                            ConstType = "T"
                        End If
                        ' Pads the branch to three characters: "7" becomes "007" and "12" becomes
                        ' "012". An empty branch becomes "00", and three or more characters are
                        ' left alone.
                        If Len(StrBrId) <= 1 Then
                            StrBrId = "00" & StrBrId
                        ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                            StrBrId = "0" & StrBrId
                        End If
                        ' ShrType was set from PrdShrtDesc when the product was chosen. "ASREP" or
                        ' "ASINST" in any case gives A, exactly "BS" gives B, and anything else
                        ' gives N.
                        sbsno = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")
                        If UCase(sbsno) = "ASREP" Or UCase(sbsno) = "ASINST" Then
                            sbsno = "A"
                        ElseIf sbsno = "BS" Then
                            sbsno = "B"
                        Else
                            sbsno = "N"
                        End If
                        ' The ID is built as series letter, padded branch, constitution letter,
                        ' "0", then AutoNum. For example, A, "007", I, "0" and "123" give
                        ' "A007I0123".
                        NewCusId = sbsno & StrBrId & ConstType & VOthers & StrNewCuid

                        ' Only when the generated ID differs from the current one is it written to
                        ' NewCusID, and a P010 message is added that combines the CusID caption
                        ' with the new ID.
                        If VEmpno.Trim <> NewCusId.Trim Then
                            dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = NewCusId.Trim
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & NewCusId, "")
                        End If
                        ' Approval date and approver are stamped on the charge rows only when at
                        ' least one charge ID is selected.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                        If SelectedItems <> "" Then
                            FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If

                        ' The approved screen is sent with current messages embedded, along with
                        ' AllowOverride, "N", "Y", the operation tag and captions. The returned
                        ' status then passes through the child check before it is tested.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strUnath1, struser, strOPRTN, _ScrXmlCaption)
                        ' FnChkChildApproval can turn a successful result into "0" with child
                        ' errors, because strLclRet is passed ByRef. It must run before the status
                        ' test below.
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If strLclRet(0) <> "-1" Then StrCommitFld = "0"
                        ' On failure, the data layer's message XML becomes the message text and
                        ' the transaction is rolled back. The method returns at once, skipping the
                        ' common message and commit block below.
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        End If
                        ' After a successful update, the pending unauthorised entry for this
                        ' screen key is removed; a failure here clears the commit flag.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then StrCommitFld = "0"
                        End If

                        If strLclRet(0) = "-1" Then
                            dssel = dsnew.Copy
                            ' Column 0 of TBLCONTROL in the approved screen holds address rows as
                            ' XML. They are rebuilt in element format so each row can be copied
                            ' field by field.
                            Remarks = dssel.Tables("TBLCONTROL").Rows(0).Item(0)
                            If Remarks <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(Remarks, "")
                                Remarks = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(Remarks, "")


                                ' A one-row ITEMDET table is reused for every address row. Its
                                ' columns are created from the source columns only while the first
                                ' row is copied.
                                dsAdd = New DataSet
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                '******

                                For icnt = 0 To dsAddRef.Tables(0).Rows.Count - 1

                                    ' Values are copied by column position, so every source row is
                                    ' written into the single row of dsAdd, replacing the previous
                                    ' row's values in those columns.
                                    For ccnt = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If icnt = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add((dsAddRef.Tables(0).Columns(ccnt).ColumnName))
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0).Item(ccnt) = dsAddRef.Tables(0).Rows(icnt).Item(ccnt)
                                    Next
                                    ' Audit columns are added only on the first pass. Later rows
                                    ' do not overwrite them, so every address row carries the same
                                    ' audit values.
                                    If icnt = 0 Then
                                        For int = 1 To dssupd.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(int).ToString(), dssupd.Tables(0).Rows(0).Item(int), "ITEMDET")
                                        Next
                                    End If
                                    ' Each address row is serialised alone and passed through
                                    ' FnAssignAddsToDS, which adds approval flags, purpose, ID,
                                    ' sub-ID and creator fields for tag A.
                                    Remarks = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    'Subsequent Txn with the same desc
                                    stradd2 = FnAssignAddsToDS("CUS", VEmpno, "1", Remarks, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd += stradd2
                                Next
                                ' Every piece arrives wrapped in its own NewDataSet root, so all
                                ' roots are removed and one is put around the joined rows. For
                                ' example,
                                ' "<NewDataSet><r1/></NewDataSet><NewDataSet><r2/></NewDataSet>"
                                ' becomes "<NewDataSet><r1/><r2/></NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                ' All address rows are saved in one call inside the same
                                ' transaction, so a failure here rolls back the customer update as
                                ' well.
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                If StrAddRet(0) <> "-1" Then StrCommitFld = "0"
                            End If
                        End If
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                        '****Rejected By Approver
                    ElseIf strAppRet(0) = "2" Then
                        ' Code "2" sets only a message; the commit flag stays "-1", so the
                        ' transaction is committed.
                        strMsgID = "P014"
                        '****Record being Modified
                    ElseIf strAppRet(0) = "3" Then
                        strMsgID = "P007"
                        StrCommitFld = "0"
                        'Send To Maker
                    ElseIf strAppRet(0) = "4" Then
                        ' For code "4", FnCheckChildApprvl and the child check run on dsRtn.
                        ' Unlike code "1", a failure does not return early; it falls through to
                        ' the common rollback and reply.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If strLclRet(0) <> "-1" Then StrCommitFld = "0"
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
                            ' V040 is set only when the unauthorised entry was removed
                            ' successfully.
                            strMsgID = "V040"
                        End If

                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If
                    ' An empty message ID leaves the text unchanged; otherwise the resource text
                    ' for the ID in the user's language is appended as a Process message.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    End If

                    ' A single commit or rollback covers every approval code. StrRet(0) is set
                    ' here from the commit flag, not from FnApprove's code.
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

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    Dim strRejRet() As String
                    ' Rejection first runs FnReject. Only when it succeeds is the customer record
                    ' updated with status "R", without the caption argument the approval call
                    ' passes.
                    strRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If strRejRet(0) = "-1" Then
                        Dim strStatus As String = "R"
                        Dim strUnath1 As String = "N"
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strStatus, strUnath1, strOPRTN)
                        If strLclRet(0) <> "-1" Then StrCommitFld = "0"
                        If StrCommitFld = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                    Else
                        StrCommitFld = "0"
                        ' When FnReject fails, its own code is returned as the status instead of
                        ' "0", and E001 is appended.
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
                ' NF, GF, A, R and any unknown tag reach here; the reply is always built from
                ' dsRtn and the accumulated messages.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            Finally
                ' Rolls back only a transaction that no branch finished, then closes the
                ' connection whatever the outcome.
                If strtxnflag = "Y" Then objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Checks whether the customer's account has child records that block approval. It reads
        ''' the business date, branch, product and account from the given dataset and calls
        ''' FnCusChkBOChildApproval. A "0" reply means its XML lists ERRORNO and VALUE rows, and
        ''' each one becomes an ERROR message. The result is delivered only through the ByRef
        ''' strLclRet; it also overwrites the StrBrId and strPrdId fields.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
            Try

                Dim dsDeatil As DataSet
                Dim i, cnt As Integer
                Dim msgval As String
                Dim strDate As String
                Dim strErr(2) As String
                strDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                Dim StrAcctId As String = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
                strErr = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrAcctId, strDate)
                ' When the caller's step already failed, its message XML becomes the base, so
                ' child errors are appended after it instead of replacing it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                dsDeatil = New DataSet
                If strErr(0) = "0" Then
                    dsDeatil = objTDll.FnXMLToDS(strErr(1))
                    cnt = dsDeatil.Tables(0).Rows.Count - 1
                    For i = 0 To cnt
                        ' Status and messages are written inside the loop, so a "0" reply with no
                        ' rows leaves strLclRet exactly as the caller passed it.
                        strLclRet(0) = strErr(0)
                        strerrmsg1 = objTDll.FNReadResource(dsDeatil.Tables(0).Rows(i).Item("ERRORNO"), strlang, "MSG")
                        ' Each row's VALUE fills the parameters of the resource text for its
                        ' ERRORNO before it is appended as an ERROR message.
                        msgval = clsXMLMessage.FnAssgnMsgParam(dsDeatil.Tables(0).Rows(i).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsDeatil.Tables(0).Rows(i).Item("ERRORNO"), "ERROR", msgval, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Loads data for tags M and V. M first checks through FnValidUpDate whether the period may
        ''' still change, then fetches; V fetches directly. Found data gives status "-1", a "0"
        ''' fetch gives "1" with V017, and other tags only set evTaskName and return an empty
        ''' status.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try

                Dim Month As String
                Dim strMsgId As String

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId")
                ' strCusId takes the EmpNo value; it is the second key for both the validity check
                ' and the fetch.
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                Dim Year1 As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("year")
                Month = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If strOPRTN = "M" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Dim dsValid As DataSet

                    strLclRet = objdal.FnValidUpDate(strUnqID, strCusId, StrBrId, Year1, Month)

                    If strLclRet(0) = "-1" Then
                        dsValid = New DataSet
                        dsValid = objTDll.FnXMLToDS(strLclRet(1))
                        ' When the first cell of the validity result is "Y", the reply is status
                        ' "0" with the fixed message below. The message is a literal XML string,
                        ' so no resource lookup is done, and it replaces strerrmsg in the reply.
                        If dsValid.Tables(0).Rows(0).Item(0) = "Y" Then
                            StrRet(0) = "0"
                            strMsgId = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Can Not Update After FASPosting</MSGVALUE></Process></ERRMSG>"
                            objtxn.FuncCommitTransaction(strUnqID)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strMsgId)
                            Return StrRet
                        Else

                            strLclRet = objdal.FnFetchPayDetl(strUnqID, StrBrId, strCusId, Year1, Month)

                            If strLclRet(0) = "-1" Then

                                Dim dsrem As New Data.DataSet
                                Dim dsnew As New Data.DataSet
                                Dim ds_Rem As New Data.DataSet

                                dsrem = objTDll.FnXMLToDS(strLclRet(1), "")
                                ' Fetched values are written into ds, not dsRtn, and the reply is
                                ' built from ds. Most columns keep their names, but HBAInt is
                                ' filled from HBAAccu, HORmrk from HO_Remarks and BRRmrk from
                                ' BR_Remarks. Any column missing on either side throws.
                                Dim sselDRW As DataRow = ds.Tables("TBLCONTROL").Rows(0)
                                sselDRW.Item("Basic") = dsrem.Tables(0).Rows(0).Item("Basic")
                                sselDRW.Item("TotEar") = dsrem.Tables(0).Rows(0).Item("TotEar")
                                sselDRW.Item("SpPay") = dsrem.Tables(0).Rows(0).Item("SpPay")
                                sselDRW.Item("HRA") = dsrem.Tables(0).Rows(0).Item("HRA")
                                sselDRW.Item("da") = dsrem.Tables(0).Rows(0).Item("da")
                                sselDRW.Item("SplAllow") = dsrem.Tables(0).Rows(0).Item("SplAllow")
                                sselDRW.Item("CCA") = dsrem.Tables(0).Rows(0).Item("CCA")
                                sselDRW.Item("ConveyAllow") = dsrem.Tables(0).Rows(0).Item("ConveyAllow")
                                sselDRW.Item("CashAllow") = dsrem.Tables(0).Rows(0).Item("CashAllow")
                                sselDRW.Item("WashAllow") = dsrem.Tables(0).Rows(0).Item("WashAllow")
                                sselDRW.Item("DeputAllow") = dsrem.Tables(0).Rows(0).Item("DeputAllow")
                                sselDRW.Item("HillAllow") = dsrem.Tables(0).Rows(0).Item("HillAllow")
                                sselDRW.Item("GradPay") = dsrem.Tables(0).Rows(0).Item("GradPay")
                                sselDRW.Item("TotDedu") = dsrem.Tables(0).Rows(0).Item("TotDedu")
                                sselDRW.Item("NetPay") = dsrem.Tables(0).Rows(0).Item("NetPay")
                                sselDRW.Item("FestAdv") = dsrem.Tables(0).Rows(0).Item("FestAdv")
                                sselDRW.Item("LIC") = dsrem.Tables(0).Rows(0).Item("LIC")
                                sselDRW.Item("GrpIns") = dsrem.Tables(0).Rows(0).Item("GrpIns")
                                sselDRW.Item("RecDep") = dsrem.Tables(0).Rows(0).Item("RecDep")
                                sselDRW.Item("Pf") = dsrem.Tables(0).Rows(0).Item("Pf")
                                sselDRW.Item("VolPF") = dsrem.Tables(0).Rows(0).Item("VolPF")
                                sselDRW.Item("SSLPrin") = dsrem.Tables(0).Rows(0).Item("SSLPrin")
                                sselDRW.Item("SSLInt") = dsrem.Tables(0).Rows(0).Item("SSLInt")
                                sselDRW.Item("SSLPrin2") = dsrem.Tables(0).Rows(0).Item("SSLPrin2")
                                sselDRW.Item("SSLInt2") = dsrem.Tables(0).Rows(0).Item("SSLInt2")
                                sselDRW.Item("HBA1") = dsrem.Tables(0).Rows(0).Item("HBA1")
                                sselDRW.Item("HBA2") = dsrem.Tables(0).Rows(0).Item("HBA2")
                                sselDRW.Item("HBA3") = dsrem.Tables(0).Rows(0).Item("HBA3")
                                sselDRW.Item("HBA4") = dsrem.Tables(0).Rows(0).Item("HBA4")
                                sselDRW.Item("RHFL") = dsrem.Tables(0).Rows(0).Item("RHFL")
                                sselDRW.Item("HBAInt") = dsrem.Tables(0).Rows(0).Item("HBAAccu")
                                sselDRW.Item("VechAdv") = dsrem.Tables(0).Rows(0).Item("VechAdv")
                                sselDRW.Item("ScrInt") = dsrem.Tables(0).Rows(0).Item("ScrInt")
                                sselDRW.Item("Quarters") = dsrem.Tables(0).Rows(0).Item("Quarters")
                                sselDRW.Item("IncTax") = dsrem.Tables(0).Rows(0).Item("IncTax")
                                sselDRW.Item("OtherRec") = dsrem.Tables(0).Rows(0).Item("OtherRec")
                                sselDRW.Item("OtherRec2") = dsrem.Tables(0).Rows(0).Item("OtherRec2")
                                sselDRW.Item("OtherRec3") = dsrem.Tables(0).Rows(0).Item("OtherRec3")
                                sselDRW.Item("OtherRec4") = dsrem.Tables(0).Rows(0).Item("OtherRec4")
                                sselDRW.Item("CompLoan") = dsrem.Tables(0).Rows(0).Item("CompLoan")
                                sselDRW.Item("AdhocInt") = dsrem.Tables(0).Rows(0).Item("AdhocInt")
                                sselDRW.Item("NewsAllow") = dsrem.Tables(0).Rows(0).Item("NewsAllow")
                                sselDRW.Item("ProfTAX") = dsrem.Tables(0).Rows(0).Item("ProfTAX")
                                sselDRW.Item("CompLoanInt") = dsrem.Tables(0).Rows(0).Item("CompLoanInt")
                                sselDRW.Item("CarAdv") = dsrem.Tables(0).Rows(0).Item("CarAdv")
                                sselDRW.Item("CarInt") = dsrem.Tables(0).Rows(0).Item("CarInt")
                                sselDRW.Item("HORmrk") = dsrem.Tables(0).Rows(0).Item("HO_Remarks")
                                sselDRW.Item("BRRmrk") = dsrem.Tables(0).Rows(0).Item("BR_Remarks")
                                sselDRW = Nothing

                            End If
                            ' Only a fetch status of "0" is reported as not found, with V017 and
                            ' status "1". Every other code, including unexpected ones, falls
                            ' through and is returned as "-1".
                            If strLclRet(0) = "0" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                strLclRet(0) = "1"
                                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                                Return strLclRet
                            End If
                            strLclRet(0) = "-1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Return strLclRet
                        End If
                    End If
                ElseIf strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' View skips the validity check and uses the same fetch, column copy and
                    ' status mapping as the modify branch.
                    strLclRet = objdal.FnFetchPayDetl(strUnqID, StrBrId, strCusId, Year1, Month)

                    If strLclRet(0) = "-1" Then

                        Dim dsrem As New Data.DataSet
                        Dim dsnew As New Data.DataSet
                        Dim ds_Rem As New Data.DataSet

                        dsrem = objTDll.FnXMLToDS(strLclRet(1), "")
                        Dim sselDRW As DataRow = ds.Tables("TBLCONTROL").Rows(0)
                        sselDRW.Item("Basic") = dsrem.Tables(0).Rows(0).Item("Basic")
                        sselDRW.Item("TotEar") = dsrem.Tables(0).Rows(0).Item("TotEar")
                        sselDRW.Item("SpPay") = dsrem.Tables(0).Rows(0).Item("SpPay")
                        sselDRW.Item("HRA") = dsrem.Tables(0).Rows(0).Item("HRA")
                        sselDRW.Item("da") = dsrem.Tables(0).Rows(0).Item("da")
                        sselDRW.Item("SplAllow") = dsrem.Tables(0).Rows(0).Item("SplAllow")
                        sselDRW.Item("CCA") = dsrem.Tables(0).Rows(0).Item("CCA")
                        sselDRW.Item("ConveyAllow") = dsrem.Tables(0).Rows(0).Item("ConveyAllow")
                        sselDRW.Item("CashAllow") = dsrem.Tables(0).Rows(0).Item("CashAllow")
                        sselDRW.Item("WashAllow") = dsrem.Tables(0).Rows(0).Item("WashAllow")
                        sselDRW.Item("DeputAllow") = dsrem.Tables(0).Rows(0).Item("DeputAllow")
                        sselDRW.Item("HillAllow") = dsrem.Tables(0).Rows(0).Item("HillAllow")
                        sselDRW.Item("GradPay") = dsrem.Tables(0).Rows(0).Item("GradPay")
                        sselDRW.Item("TotDedu") = dsrem.Tables(0).Rows(0).Item("TotDedu")
                        sselDRW.Item("NetPay") = dsrem.Tables(0).Rows(0).Item("NetPay")
                        sselDRW.Item("FestAdv") = dsrem.Tables(0).Rows(0).Item("FestAdv")
                        sselDRW.Item("LIC") = dsrem.Tables(0).Rows(0).Item("LIC")
                        sselDRW.Item("GrpIns") = dsrem.Tables(0).Rows(0).Item("GrpIns")
                        sselDRW.Item("RecDep") = dsrem.Tables(0).Rows(0).Item("RecDep")
                        sselDRW.Item("Pf") = dsrem.Tables(0).Rows(0).Item("Pf")
                        sselDRW.Item("VolPF") = dsrem.Tables(0).Rows(0).Item("VolPF")
                        sselDRW.Item("SSLPrin") = dsrem.Tables(0).Rows(0).Item("SSLPrin")
                        sselDRW.Item("SSLInt") = dsrem.Tables(0).Rows(0).Item("SSLInt")
                        sselDRW.Item("SSLPrin2") = dsrem.Tables(0).Rows(0).Item("SSLPrin2")
                        sselDRW.Item("SSLInt2") = dsrem.Tables(0).Rows(0).Item("SSLInt2")
                        sselDRW.Item("HBA1") = dsrem.Tables(0).Rows(0).Item("HBA1")
                        sselDRW.Item("HBA2") = dsrem.Tables(0).Rows(0).Item("HBA2")
                        sselDRW.Item("HBA3") = dsrem.Tables(0).Rows(0).Item("HBA3")
                        sselDRW.Item("HBA4") = dsrem.Tables(0).Rows(0).Item("HBA4")
                        sselDRW.Item("RHFL") = dsrem.Tables(0).Rows(0).Item("RHFL")
                        sselDRW.Item("HBAInt") = dsrem.Tables(0).Rows(0).Item("HBAAccu")
                        sselDRW.Item("VechAdv") = dsrem.Tables(0).Rows(0).Item("VechAdv")
                        sselDRW.Item("ScrInt") = dsrem.Tables(0).Rows(0).Item("ScrInt")
                        sselDRW.Item("Quarters") = dsrem.Tables(0).Rows(0).Item("Quarters")
                        sselDRW.Item("IncTax") = dsrem.Tables(0).Rows(0).Item("IncTax")
                        sselDRW.Item("OtherRec") = dsrem.Tables(0).Rows(0).Item("OtherRec")
                        sselDRW.Item("OtherRec2") = dsrem.Tables(0).Rows(0).Item("OtherRec2")
                        sselDRW.Item("OtherRec3") = dsrem.Tables(0).Rows(0).Item("OtherRec3")
                        sselDRW.Item("OtherRec4") = dsrem.Tables(0).Rows(0).Item("OtherRec4")
                        sselDRW.Item("CompLoan") = dsrem.Tables(0).Rows(0).Item("CompLoan")
                        sselDRW.Item("AdhocInt") = dsrem.Tables(0).Rows(0).Item("AdhocInt")
                        sselDRW.Item("NewsAllow") = dsrem.Tables(0).Rows(0).Item("NewsAllow")
                        sselDRW.Item("ProfTAX") = dsrem.Tables(0).Rows(0).Item("ProfTAX")
                        sselDRW.Item("CompLoanInt") = dsrem.Tables(0).Rows(0).Item("CompLoanInt")
                        sselDRW.Item("CarAdv") = dsrem.Tables(0).Rows(0).Item("CarAdv")
                        sselDRW.Item("CarInt") = dsrem.Tables(0).Rows(0).Item("CarInt")
                        sselDRW.Item("HORmrk") = dsrem.Tables(0).Rows(0).Item("HO_Remarks")
                        sselDRW.Item("BRRmrk") = dsrem.Tables(0).Rows(0).Item("BR_Remarks")
                        sselDRW = Nothing

                    End If
                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    End If
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
                ' For any other tag, evTaskName is set to ChkLstBoxLoad in the entity variables,
                ' so it travels in the reply built from dsRtn.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(0) = ""
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            Finally
                ' This method begins no transaction, so Finally only closes the connection.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Deletes the record shown on screen. Branch and customer come from the first table.
        ''' FnCusMstAppChk decides whether the child-record check runs first, and in both paths the
        ''' unauthorised entries are removed before FnDelCusMst. The whole delete runs in one
        ''' Serializable transaction, and the status returned comes from the commit flag.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim tranMode As Boolean
            Try
                Dim tmpdsdel As DataSet
                Dim DSdel(2), DsRet(2), strMsg As String
                Dim strResMsg As String

                DSdel(0) = "-1"
                DsRet(0) = "-1"
                tmpdsdel = New DataSet
                Dim strCompcheck As String = "-1"
                StrCommitFld = "-1"



                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                StrBrId = ds.Tables(0).Rows(0).Item("BrId")
                strCusId = ds.Tables(0).Rows(0).Item("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' The screen key here is branch|customer, and it is also written into TBLCONTROL
                ' with the menu ID so the serialised XML carries them to FnDelCusMst.
                strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
                strTblName = ds.Tables(0).TableName

                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                strXml = objTDll.FnDSToXML(ds)

                objtxn.FuncCreateConnection(strUnqID, strconn)
                ' tranMode is local and set to True right after Begin, so Finally rolls back if
                ' anything throws before the commit or rollback below.
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                tranMode = True

                'Child Record Check Starts
                strCompcheck = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)

                ' Only a "-1" from FnCusMstAppChk runs the child-record check; any other value
                ' goes straight to deleting unauthorised entries and the record.
                If strCompcheck = "-1" Then

                    '** Checking whether there is any child record for master table is approved state.
                    DSdel = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                    ' Any child row found cancels the delete. Each ERRORNO and VALUE pair becomes
                    ' a VALIDATION message, and the reply XML is rebuilt on every pass, so the
                    ' last one holds them all.
                    If DSdel(0) <> "-1" Then StrCommitFld = "0"

                    If DSdel(0) <> "-1" Then

                        tmpdsdel = objTDll.FnXMLToDS(DSdel(1))

                        For IntVald = 0 To tmpdsdel.Tables(0).Rows.Count - 1
                            strResMsg = objTDll.FNReadResource(tmpdsdel.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                            strMsg = clsXMLMessage.FnAssgnMsgParam(tmpdsdel.Tables(0).Rows(IntVald).Item("VALUE"), strResMsg)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, tmpdsdel.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strMsg, "")
                            DSdel(0) = "0"
                            DSdel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next
                    Else
                        'No child records for the main CusId, so proceeding with delete operation
                        DSdel = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If DSdel(0) <> "-1" Then StrCommitFld = "0"
                        If DSdel(0) = "-1" Then
                            DSdel = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If DSdel(0) <> "-1" Then StrCommitFld = "0"

                            '** Child Record Deleted Successfully 
                            If DSdel(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                DSdel(0) = "-1"
                                DSdel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                            Else
                                '** Child Record Deletion Failed
                                strerrmsg = DSdel(1)
                                DSdel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            '** Child record delete from UnAUth Failed
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            ' Slot 0 is set to "1" here, but the caller receives DsRet, whose
                            ' status comes only from the commit flag, so this path returns "0".
                            DSdel(0) = "1"
                            DSdel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    DSdel = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If DSdel(0) <> "-1" Then StrCommitFld = "0"
                    If DSdel(0) = "-1" Then
                        DSdel = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If DSdel(0) <> "-1" Then StrCommitFld = "0"

                        '** Child Record Deleted Successfully 
                        If DSdel(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            DSdel(0) = "-1"
                            DSdel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                        Else
                            '** Child Record Deletion Failed
                            strerrmsg = DSdel(1)
                            DSdel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        '** Child record delete from UnAUth Failed
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        DSdel(0) = "1"
                        DSdel(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

                ' One commit or rollback for the whole delete. tranMode is cleared so Finally does
                ' not roll back again.
                If StrCommitFld = "-1" Then

                    objtxn.FuncCommitTransaction(strUnqID)
                    tranMode = False
                    DsRet(0) = "-1"
                Else

                    objtxn.FuncRollbackTransaction(strUnqID)
                    tranMode = False
                    DsRet(0) = "0"
                End If
                DsRet(1) = DSdel(1)
                Return DsRet
            Catch
                Throw
            Finally
                If tranMode = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim StrValues As String
                Dim colnParams As New Collection
                Dim colnParamsVal As New Collection
                Dim DsTmp As New DataSet
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then
                    ' The product becomes "Manual" when CUS_tShrAcctMst has no rows or its PrdID
                    ' is null. If the table lacks a PrdID column, the parameter gets whatever
                    ' strPrdId already holds on this instance.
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
                    colnParams.Add("@P_PrdID")
                    colnParamsVal.Add(strPrdId)
                End If
                ' The list helper is initialised before each list request, then queried with the
                ' request key, purpose and parameters.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colnParamsVal, colnParams)
                StrValues = objTDll.FnDSToXML(DsObj)
                Return StrValues
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Handles a change on one control, named by ctrlname. TXTConstCode validates the
        ''' constitution code, CBOCustomerType refreshes member controls, and TXTPrdID validates the
        ''' product and loads its charges. It returns strLclRet with "-1" or "0" and dsRtn as XML,
        ''' including control-state rows in TBLOMTASK.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

            Try
                Dim strMsgId(2) As String

                Dim dssel As Data.DataSet
                Dim msg As String
                dssel = New Data.DataSet
                ' Reset because strLclRet is a field; without it, a failure code left by an
                ' earlier call would be returned.
                strLclRet(0) = "-1"
                Dim errstr As String
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")

                Dim constcode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
                Dim ConstType As String
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If constcode <> ("") And ctrlname = "TXTConstCode" Then
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, constcode)
                    dssel = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' An empty lookup result is treated as an invalid code and handled by the V002
                    ' branch below.
                    If dssel.Tables.Count = 0 OrElse dssel.Tables(0).Rows.Count = 0 Then strLclRet(0) = "0"
                    If strLclRet(0) = "-1" Then
                        dssel = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Here any constitution other than "Individual" maps to O, unlike the I, N
                        ' or T mapping used when an ID is generated during approval.
                        If dssel.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            ConstType = "I"
                        Else
                            ConstType = "O"
                        End If
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dssel.Tables(0).Rows(0).Item("ConstType")
                        ' FntaskMember rebuilds TBLOMTASK and Fntask appends to it, so this order
                        ' must hold; the reverse order would lose Fntask's rows.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Member") Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Non Member") Then
                            FntaskMember(dsRtn, "NonMem")
                        End If

                        Fntask(dsRtn, , ConstType)
                    Else
                        ' An unknown code adds a V002 message filled with the ConstCode caption
                        ' and returns status "0".
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        msg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", msg, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                If ctrlname = "CBOCustomerType" Then
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Member") Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Non Member") Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    ' A customer-type change always applies the individual layout, whatever the
                    ' constitution is.
                    Fntask(dsRtn, , "I")
                End If

                'Prd ID validation
                If strPrdId <> ("") And ctrlname = "TXTPrdID" Then
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                    If strLclRet(0) = "-1" Then

                        Dim dschk As DataSet

                        dschk = New DataSet
                        ' The product's repatriation flag and short description are copied onto
                        ' the screen. ShrType later decides the series letter of a generated
                        ' customer ID during approval.
                        dschk = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")))
                        If dschk.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dschk.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dschk.Tables(0).Rows(0).Item("PrdShrtDesc")

                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = ("Individual") Then
                                ConstType = "I"
                            Else
                                ConstType = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Member") Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = ("Non Member") Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                            Fntask(dsRtn, , ConstType)

                        End If
                        ' Charge IDs are loaded only after the product is accepted. ChargeId is
                        ' reset before the loop, so earlier selections are replaced.
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        If strChargeID(0) = -1 Then

                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                ' Charge IDs are joined with "|" and replace whatever ChargeId
                                ' already holds; the last row gets no separator. For example, rows
                                ' C1, C2, C3 on an empty value give "C1|C2|C3".
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                                End If
                            Next
                        End If
                        ' The status is set to success even when the charge lookup returned no
                        ' data.
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        errstr = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", errstr, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                ' The reply always replaces slot 1 with dsRtn as XML, so any message text stored
                ' there on the validation paths is sent through strerrmsg instead.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Appends control-state rows for the individual-only controls to TBLOMTASK in the given
        ''' dataset, which is a reference, so the caller's dataset changes. Modes "U" and "H" count
        ''' as read-only, and "AM" also locks TXTConstCode and TXTPrdID. The table must already
        ''' exist with its columns, which FntaskMember creates.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                Dim RetVal As Boolean = False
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
                ' Flags are passed in the order enable, visible, read-only, row-hide, clear.
                ' Editable individual: enabled and shown. Editable other: row hidden. Read-only
                ' individual: shown and read-only. Read-only other: row hidden and read-only.
                If strmode <> "ReadOnly" Then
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
        ''' Rebuilds TBLOMTASK with seven string columns and one blank row, then appends rows for
        ''' the member-only controls. "Mem" shows them, "NonMem" hides their rows, and any other
        ''' value adds no rows. The dataset must already hold a TBLOMTASK table, because Remove
        ''' throws when the name is missing.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim RetVal As Boolean = False
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' The blank first row stays in place: FnTaskGroup with IsNewDataRow writes at
                ' index Count, so with one row the first control goes to row 1, the next to row 2,
                ' and so on.
                Dim dr As DataRow = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(dr)
                Dim ColTbl As System.Data.DataColumnCollection = ds.Tables("TBLOMTASK").Columns
                With ColTbl
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                Dim MemDet As String = ""
                If strCusType = "Mem" Then
                    MemDet = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    MemDet = "HideMemDet"
                Else
                    MemDet = ""
                End If

                ' Only "U" and "H" become read-only; any other mode, including the default "",
                ' gets the editable layout.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                If MemDet = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)

                        ' The repatriation controls are shown only when WhetherRepatriate is
                        ' exactly "Yes"; otherwise their rows are hidden.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = ("Yes") Then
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

                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = ("Yes") Then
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
                ElseIf MemDet = "HideMemDet" Then
                    ' Non-members get every member control enabled but hidden by row, so the page
                    ' hides them without changing their enable state.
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
        ''' Returns the next sequence value for Purpose. When GetCurrentValue returns an empty
        ''' string, the sequence is initialised first and the next value is drawn with prefix and
        ''' suffix. Otherwise strlocation is passed and prefix and suffix are not used. In both
        ''' cases the result is the Value column of the first returned row.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

            Try

                Dim scno As String
                Dim scid As String
                With objseq
                    scno = .GetCurrentValue(strUnqID, Purpose, "")

                    If scno = "" Then

                        ' Runs only on the first draw for this purpose, so later calls go through
                        ' the branch below.
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1)

                        scid = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                        Return objTDll.FnXMLToDS(scid).Tables(0).Rows(0).Item("Value")
                    Else
                        scid = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(scid).Tables(0).Rows(0).Item("Value")
                    End If

                End With

            Catch

                Throw

            End Try
        End Function


        ''' <summary>
        ''' Writes one control-state row into TBLOMTASK. The target row is the last row, or, when
        ''' IsNewDataRow is True, a new row appended after it. Each flag left at vbNullChar is
        ''' stored as an empty string. For example, a table with one row and IsNewDataRow True gives
        ''' i = 1, so one row is added and filled.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim i As Integer
                Dim DrowNew As DataRow
                i = dsTask.Tables("TBLOMTASK").Rows.Count - 1

                If IsNewDataRow Then
                    i += 1
                    ' A row is added only when the computed index is past the end. Without
                    ' IsNewDataRow, the last existing row is overwritten instead.
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                        DrowNew = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(DrowNew)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID

                If Not (yRnEnable = vbNullChar) Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
                End If

                If Not (yRnVisible = vbNullChar) Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
                End If

                If Not (yRnReadOnly = vbNullChar) Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
                End If

                If Not (yRnRowHide = vbNullChar) Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
                End If

                If Not (yRnClearCtl = vbNullChar) Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
                End If

                ' In Visual Basic, a String compared with Nothing by = is also equal when it is
                ' "", so both an omitted focus target and an empty one store "".
                If Not (FocusToCtlID = Nothing) Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""
                End If

            Catch
                Throw
            End Try
        End Function

#Region " Sequence Creator Combo Control Functions "
        ''' <summary>
        ''' Draws the next value for the purpose and branch, then registers it with SetNextValue.
        ''' When that reply's Changed is not "0", its Value replaces the drawn one. With no returned
        ''' table or row, the function returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim DsSeqCre As New DataSet
                Dim DsSeqCreSet As New DataSet
                Dim strSeq As String

                With objseq
                    DsSeqCre = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If DsSeqCre.Tables.Count > 0 Then
                        If DsSeqCre.Tables(0).Rows.Count > 0 Then
                            strSeq = DsSeqCre.Tables(0).Rows(0).Item("Value")
                            DsSeqCreSet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeq, strPurpose, "", strBrID))
                            If DsSeqCreSet.Tables(0).Rows(0).Item("Changed") <> ("0") Then '"0" then means no change is needed
                                strSeq = DsSeqCreSet.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strSeq
                        End If
                    End If
                End With

            Catch

                Throw

            Finally
            End Try
        End Function
        ''' <summary>
        ''' Reads the next value without registering it. Tables(0) must exist, and an empty table
        ''' returns Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim DsSeqCre, DsSeqCreSet As DataSet
                Dim strSeq As String

                DsSeqCre = New DataSet
                DsSeqCreSet = New DataSet

                With objseq
                    'next value
                    DsSeqCre = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If DsSeqCre.Tables(0).Rows.Count > 0 Then
                        strSeq = DsSeqCre.Tables(0).Rows(0).Item("Value")
                        Return strSeq
                    End If

                End With

            Catch

                Throw

            Finally
            End Try
        End Function
#End Region
        ''' <summary>
        ''' Adds audit and approval fields to one row of address XML, according to the operation
        ''' tag. NC and GC mark the row auto-approved when FnChkApprv returns "0", and pending
        ''' otherwise. MC stamps modifier and time. A always marks it approved but names "Auto" as
        ''' approver only for "0". Creator and time are added for every tag, and the result is
        ''' returned in attribute format.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim dsRemarks As New DataSet
                Dim strRem As DataTable = New DataTable
                Dim StrRet(2) As String
                Dim strXmls As String

                dsRemarks = objTDll.FnXMLToDS(strAddsXml)

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                    If StrRet(0) = "0" Then

                        FnAssignToDS(dsRemarks, "LSTAPPRVDBY", "Auto", "ITEMDET")

                        FnAssignToDS(dsRemarks, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsRemarks, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsRemarks, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsRemarks, "SENDTOEDIT", "N", "ITEMDET")
                    Else

                        ' Because FnAssignToDS never writes an empty value, these "" calls only
                        ' add the columns when they are missing and leave any existing value as it
                        ' is.
                        FnAssignToDS(dsRemarks, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsRemarks, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsRemarks, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsRemarks, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsRemarks, "SENDTOEDIT", "Y", "ITEMDET")
                    End If

                    FnAssignToDS(dsRemarks, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsRemarks, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsRemarks, "SUBID", SubID, "ITEMDET")

                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsRemarks, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsRemarks, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                    If StrRet(0) = "0" Then

                        FnAssignToDS(dsRemarks, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsRemarks, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsRemarks, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsRemarks, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsRemarks, "SENDTOEDIT", "N", "ITEMDET")
                    Else

                        FnAssignToDS(dsRemarks, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsRemarks, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsRemarks, "SENDTOEDIT", "N", "ITEMDET")

                    End If
                    FnAssignToDS(dsRemarks, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsRemarks, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsRemarks, "SUBID", SubID, "ITEMDET")
                End If
                FnAssignToDS(dsRemarks, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsRemarks, "CRTDDT", AccessdDt, "ITEMDET")
                strXmls = objTDll.FnXMLInAttrFrmt(dsRemarks)
                Return strXmls

            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Sets one column on table TblNumber. TblNumber is a String, so the table is found by
        ''' name, and every caller here passes "ITEMDET".
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try
                Dim intCnt As Integer
                ' A new column receives the value on every row, while an existing column gets only
                ' row 0 written.
                If Not (DSet.Tables(TblNumber).Columns.Contains(ItmName)) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For intCnt = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not (ItmVal = "") Then
                            DSet.Tables(TblNumber).Rows(intCnt).Item(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    ' When the column already exists, only the first row is written. An empty
                    ' ItmVal never overwrites anything on either path.
                    If Not (ItmVal = "") Then
                        DSet.Tables(TblNumber).Rows(0).Item(ItmName) = ItmVal.ToString
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a new string column to the first table and sets it on row 0.
        ''' DataColumnCollection.Add throws when the column name already exists, so the column must
        ''' be new.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

            Try

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

            Catch ex As Exception

                Throw

            End Try

        End Function
        ''' <summary>
        ''' Like FnAssignToDS, but when the column already exists it writes the value to every row
        ''' rather than only row 0. The approval flow relies on this to stamp audit values across
        ''' all rows of a grid or table. Empty values never overwrite, and the table is found by
        ''' name.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Try
                Dim IntCnt As Integer

                Dim blnColExist As Boolean = False

                ' Column names are compared with =, so the result follows the project's Option
                ' Compare setting.
                For IntCnt = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(IntCnt).ColumnName = strItmName Then
                        blnColExist = True
                        Exit For
                    End If
                Next
                If blnColExist = False Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If
                For IntCnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not (strItmVal = "") Then
                        DSet.Tables(StrTblNum).Rows(IntCnt).Item(strItmName) = strItmVal.ToString
                    End If
                Next

            Catch
                Throw
            Finally
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
