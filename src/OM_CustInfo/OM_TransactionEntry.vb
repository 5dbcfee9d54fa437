#Region "Imports"
Imports System.Data
Imports System.Data.SqlClient
#End Region

Namespace OM_CustInfo
    Public Class OM_TransactionEntry
#Region "Variable Decalaration"
        ''' <summary>
        ''' The collaborators below are created once per instance and reused by every call on it;
        ''' none of them is reassigned anywhere in this class.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objBL As New WELNONO.BL_CustInfo.ClsBL_DividendReceivedEntry
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        ''' <summary>
        ''' Supplies the insert, update, select and lookup calls that the handlers below make with
        ''' strUnqID as their first argument.
        ''' </summary>
        Dim objdal As New WELNONO.DAL_CustInfo.clsDAL_TransactionEntry
        Dim objdalcom As New WELNONO.CUS.DAL.clsDAL_CusComFunctions
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Every connection, transaction, commit, rollback and close call on objtxn in this class
        ''' passes strUnqID as its key, so FnAssgnEvToStr must have set strUnqID before objtxn is
        ''' used.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' Sequence source read by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
        ''' </summary>
        Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Unauthorized-record service: FnFetchFrmDB loads a pending record through it,
        ''' FnDeleteFrmDB deletes pending records through it, and FnAssignAddsToDS asks its
        ''' FnChkApprv call which approval stamps to apply.
        ''' </summary>
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objadd As New DAL_Address
        ''' <summary>
        ''' Entity-value collections filled from the request by FuncGetXMLString and read with
        ''' FnRtnEntColValue; FnFetchFrmDB writes evTaskName back into them, and FuncSetXMLString
        ''' serializes them into each reply.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Private _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        Dim strScrChangXML As String
        Private _ScrXmlCaption As String
        Private _ParentScrId As String
        ''' <summary>
        ''' Instance fields shared between methods: FnAssgnEvToStr and the handlers set them and
        ''' later steps read them, so a value left by one call stays until a later call overwrites
        ''' it.
        ''' </summary>
        Dim strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId As String
        Dim strchecksum, StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang, strTblName As String
        Dim strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode, strconn, strPrdId As String
        Dim StrDispFld, strSellerCode, StrMsgParam, strscreenxml, StrOprBrId, strtxnflag, strScrID As String
        Dim strFundCode, StrFundName As String
        Dim StrBuyingdate, StrTotalQty, StrNAV, StrTotalAmount, StrBuyID, StrRemainigUnits, StrDividendAmount, StrTotalDividend As String
        Dim tranmode1, tranmode2 As Boolean
        ''' <summary>
        ''' Shared DataSets; ds and dsRtn receive the parsed request in each handler, and the
        ''' replies are built from them.
        ''' </summary>
        Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef, dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
        Dim DRW, dradd As DataRow
        ''' <summary>
        ''' Each array has upper bound 2, giving slots 0 to 2; the code here uses slot 0 for a
        ''' status string and slot 1 for XML or message text.
        ''' </summary>
        Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        Dim inti, IntVald As Integer
        Dim strScrMVal As String
        Dim stropbrid As String
        Dim strUsrID As String
        Dim strDtTime As String
#End Region

        ''' <summary>
        ''' Answers the screen's initial load without any database call. The request is parsed once
        ''' to fill the shared fields, parsed again into dsRtn, and returned as reply XML with
        ''' status -1.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try

                Dim dsDetail As DataSet
                Dim strRtn(2) As String

                ' A separate DataSet receives the first parse, so dsRtn is filled only by the
                ' second parse below.
                dsDetail = New DataSet
                dsDetail.DataSetName = "DETAIL"

                ' This must run before FuncSetXMLString so that ColnEntVar and the language and
                ' user fields reflect this request rather than an earlier one.
                Call FnAssgnEvToStr(strXml, ColnEntVar, dsDetail)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                strRtn(0) = "-1"
                strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRtn
            Catch ex As Exception
                Throw
            End Try
        End Function
        Public Property ParentScrId() As String
            Get
                Return Me._ParentScrId
            End Get
            Set(ByVal value As String)
                Me._ParentScrId = value
            End Set
        End Property

        Public Property ParentMnuId() As String
            Get
                Return Me._ParentMnuId
            End Get
            Set(ByVal value As String)
                Me._ParentMnuId = value
            End Set
        End Property
        Public Property ParentXML() As String
            Get
                Return Me._ParentXML
            End Get
            Set(ByVal value As String)
                Me._ParentXML = value
            End Set
        End Property
        ''' <summary>
        ''' Parses the request into ColnEntVar and the given DataSet, then copies the event values
        ''' the handlers need into shared fields: menu, user, date-time, browser language, operation
        ''' tag, branch and screen. The connection key strUnqID built here is what objtxn uses for
        ''' the rest of the call.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)

                ' The connection string is read from configuration on each call and later handed
                ' to FuncCreateConnection.
                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                ' strOPRTN is the tag the handlers branch on, such as NC, MC, M, N, U and V.
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Builds the per-request key by concatenating user, menu and date-time and then
                ' removing spaces; for example, user U1, menu M9 and time 10:15 AM give
                ' U1M910:15AM.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
                strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Saves the screen record on the connection keyed by strUnqID: NC and GC insert through
        ''' FunINT_sInsTransaction, and MC updates through FunCUS_sUPDTranction. A -1 reply from
        ''' either call commits, sets status -1 and appends message P020; any other reply rolls
        ''' back, sets status 0 and appends P006.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim strRtn(2) As String
            Try
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' Reading row 0 of TBLCONTROLDEF means the request must carry that table with a
                ' row, or the save throws before any connection opens.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' strTblName takes the name of whichever table comes first in dsRtn.
                strTblName = dsRtn.Tables(0).TableName
                ' Opened here and closed in the Finally block on every exit, including the early
                ' returns and exceptions.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                '---- New Record and Copy
                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    ' The whole request DataSet, with all its tables, is serialized and sent to
                    ' the insert call as one XML string.
                    Dim strXmlDS As String = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objdal.FunINT_sInsTransaction(strXmlDS, strUnqID)

                    If strLclRet(0) = "-1" Then
                        strRtn(0) = "-1"
                        ' The message text is looked up by resource key in the language held in
                        ' strlang before it is appended to strerrmsg.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        strRtn(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    ' The reply combines ColnEntVar, dsRtn and the accumulated messages.
                    strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    Return strRtn

                    '---- modified record
                ElseIf strOPRTN = "MC" Or strOPRTN = "GC" Then
                    Dim strXmlDS As String = objTDll.FnDSToXML(dsRtn)
                    ' The update takes the Security column of the first TBLCONTROL row as its
                    ' third argument, so that column must be present for MC saves.
                    Dim strXmlACCTID As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Security")
                    strLclRet = objdal.FunCUS_sUPDTranction(strUnqID, strXmlDS, strXmlACCTID)


                    If strLclRet(0) = "-1" Then
                        strRtn(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"))
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        strRtn(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"))
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    strRtn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strRtn

                End If
                ' Reached only when strOPRTN matches none of the tags above; the slots of strRtn
                ' are then still Nothing.
                Return strRtn

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Checks child records for the branch, product and account taken from the first rows of
        ''' CUS_tCusMst and CUS_tShrAcctMst, on the business date from ColnEntVar. When
        ''' FnCusChkBOChildApproval replies 0, each returned row's ERRORNO and VALUE become an ERROR
        ''' message appended to strerrmsg, and strLclRet takes status 0 and the full text. Results
        ''' reach the caller only through the ByRef strLclRet and the shared strerrmsg, StrBrId and
        ''' strPrdId fields.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()

            Try
                Dim StrChildRecrds() As String = New String(2) {}
                Dim strBusnsDt, strAcctId As String
                Dim dsChldRec As DataSet
                Dim SntChldRec, EndChldRec As Integer
                ' evBusnsDt comes from ColnEntVar, so this request must already have been parsed
                ' by an earlier call.
                strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' StrBrId set here is the branch that FnGetAutoNum later passes to the sequence
                ' source.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
                StrChildRecrds = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctId, strBusnsDt)
                ' If the caller's status is already 0, its message text becomes the starting
                ' strerrmsg, so child messages are appended after it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)

                End If
                dsChldRec = New DataSet
                If StrChildRecrds(0) = "0" Then

                    dsChldRec = objTDll.FnXMLToDS(StrChildRecrds(1))
                    ' Last row index; with no rows it is -1, and the loop body never runs.
                    SntChldRec = dsChldRec.Tables(0).Rows.Count - 1
                    For EndChldRec = 0 To SntChldRec
                        strLclRet(0) = StrChildRecrds(0)
                        ' ERRORNO is a resource key; FnAssgnMsgParam then places the row's VALUE
                        ' into the looked-up text before it is appended.
                        strerrmsg1 = objTDll.FNReadResource(dsChldRec.Tables(0).Rows(EndChldRec).Item("ERRORNO"), strlang, "MSG")
                        Dim StrMsphere As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChldRec.Tables(0).Rows(EndChldRec).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChldRec.Tables(0).Rows(EndChldRec).Item("ERRORNO"), "ERROR", StrMsphere, "")
                        strLclRet(1) = strerrmsg

                    Next EndChldRec
                End If

            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Loads data for the screen according to strOPRTN. M reads the saved transaction for the
        ''' requested AcctID, N assigns a new AcctID from the TRANS sequence, U reloads a pending
        ''' unauthorized record by its HDU_PK_ID, and V validates the key and fills buying and
        ''' dividend details from the business layer. The connection keyed by strUnqID is opened
        ''' before branching and closed in Finally.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsTemp, dsDate As DataSet
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                Dim strBusnsDt, strAcctId As String
                ' AcctID is read before branching, so every fetch needs a TBLCONTROL row, whatever
                ' the operation tag.
                strAcctId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If (strOPRTN = "M") Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    Dim StrRtnPrdCde(2) As String
                    strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                    strAcctId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID")
                    ' AllowOverride is passed straight through to the select call.
                    StrRet = objdal.FuncUPD_selTranction(strUnqID, strAcctId, AllowOverride)
                    ' Any other status skips this block; the shared tail then keeps the select
                    ' call's StrRet(0) but replaces StrRet(1) with dsRtn's XML.
                    If StrRet(0) = "-1" Then
                        Dim dsdate1 As New DataSet
                        Dim dsTransaction As New DataSet
                        Dim dstrans As New DataSet
                        ' Only the first row of the returned XML is used.
                        dstrans = objTDll.FnXMLToDS(StrRet(1))

                        ' These six values go into ds, not dsRtn, so this branch's reply is built
                        ' from ds.
                        ds.Tables("TBLCONTROL").Rows(0).Item("AcctID") = dstrans.Tables(0).Rows(0).Item("AcctID")
                        ds.Tables("TBLCONTROL").Rows(0).Item("Security") = dstrans.Tables(0).Rows(0).Item("Security")
                        ds.Tables("TBLCONTROL").Rows(0).Item("BookValue") = dstrans.Tables(0).Rows(0).Item("BookValue")
                        ds.Tables("TBLCONTROL").Rows(0).Item("IntrestAmount") = dstrans.Tables(0).Rows(0).Item("IntrestAmount")
                        ds.Tables("TBLCONTROL").Rows(0).Item("InterestAcc") = dstrans.Tables(0).Rows(0).Item("InterestAcc")
                        ds.Tables("TBLCONTROL").Rows(0).Item("Perunit") = dstrans.Tables(0).Rows(0).Item("Perunit")

                        ' strLclRet is started afresh for this fetch. A "0" turns the fetch into
                        ' a V017 validation stop with status "1".
                        strLclRet = New String(2) {}
                        strLclRet(0) = "-1"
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

                ElseIf strOPRTN = "N" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' The new AcctID comes from the TRANS sequence for the branch held in the
                    ' shared StrBrId field; FnGetAutoNum reads GetNextValue without the
                    ' SetNextValue step that FnSetAutoNum adds.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AcctID") = FnGetAutoNum(strUnqID, "TRANS")

                    ' StrRet is a shared field, so its status is set explicitly here before the
                    ' tail builds the reply.
                    StrRet(0) = "-1"


                ElseIf strOPRTN = "U" Then

                    ' strPKID is read from the control definition row of this request.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' FnGETUnAuth returns XML in slot 1 whose first cell holds the stored screen
                    ' XML, which is why the reply is decoded twice below.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)

                    dss = objTDll.FnXMLToDS(strLclRet(1))

                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0))
                    ' The stored XML replaces dsRtn entirely, so the key read above is written
                    ' back into the new TBLCONTROLDEF row to keep it in the reply.
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    Dim dsTransaction As New DataSet
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "V" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation works on ds, while the existence check below works on dsRtn;
                    ' a 0 from FnKeyvaldtn is returned with its slots unchanged.
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If Ret(0) = "0" Then
                        StrRet(0) = Ret(0)
                        StrRet(1) = Ret(1)
                        Return StrRet
                    ElseIf Ret(0) = "-1" Then
                        ' A 0 from FnChkExists is returned as status 1 with its slot 1 passed
                        ' through, before any field is filled.
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        End If
                        ' The business layer's rows arrive in a table named Table. When that table
                        ' has rows, the first row's values are copied into TBLCONTROL; some source
                        ' and target column names differ, for example TotalQuantity goes into
                        ' TotalQty and NAVPerUnit into NAV.
                        DsSel = objTDll.FnXMLToDS(strLclRet(1), "")
                        If DsSel.Tables.Contains("Table") Then
                            If DsSel.Tables("Table").Rows.Count > 0 Then
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BuyingDate") = DsSel.Tables(0).Rows(0).Item("BuyingDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalQty") = DsSel.Tables(0).Rows(0).Item("TotalQuantity")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("NAV") = DsSel.Tables(0).Rows(0).Item("NAVPerUnit")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalAmount") = DsSel.Tables(0).Rows(0).Item("TotalAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BuyID") = DsSel.Tables(0).Rows(0).Item("BuyID")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("RemainigUnits") = DsSel.Tables(0).Rows(0).Item("RemainingUnits")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DividendAmount") = DsSel.Tables(0).Rows(0).Item("DividendAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalDividend") = DsSel.Tables(0).Rows(0).Item("TotalDividend")
                                Dim dsdividend As New DataSet
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, strFundCode, StrFundName)
                                If StrRetLcl(0) = "-1" Then
                                    dsdividend = objTDll.FnXMLToDS(StrRetLcl(1))
                                End If
                                StrRet(0) = "-1"
                            End If
                        Else
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"))

                        End If
                    End If

                End If
                ' Set on ColnEntVar before serializing, so the reply carries ChkLstBoxLoad as its
                ' task name on every path that reaches here.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")


                ' Every path without an early return ends here, replying from dsRtn.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                ' Closes the connection on every exit, including the early returns in the M and V
                ' branches.
                objtxn.FuncCloseConnection(strUnqID)

            End Try
        End Function

        ''' <summary>
        ''' Deletes the pending unauthorized records for the current menu and the request's AcctID
        ''' inside a ReadCommitted transaction. StrCommitFld stays -1 only when FnDelUnAuthRecs
        ''' replies -1; that commits and returns status -1 with message P002. Any other reply rolls
        ''' back and returns status 0 with message E001. TranMode tracks the open transaction so
        ''' that the Finally block rolls back only when an exception escapes between begin and the
        ''' commit or rollback.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim Ret(2), strResult(2) As String
            Dim dsTran As New DataSet
            Dim DelStr As String
            DelStr = "-1"
            Dim ddd As String
            Dim TranMode As Boolean

            Try
                Ret(0) = "-1"
                strResult(0) = "-1"

                DelStr = "-1"
                ' StrCommitFld is a shared field, so it is reset here; it alone decides between
                ' commit and rollback below.
                StrCommitFld = "-1"

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strTblName = ds.Tables(0).TableName
                ' AcctID serves as the screen key passed to FnDelUnAuthRecs, and it is also
                ' written into the ScrMVal column of TBLCONTROL, with the menu id in MnuID.
                strScrMnVal = ds.Tables("TBLCONTROL").Rows(0).Item("AcctID")
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                ' Reading row 0 of CUS_tCusMst means the request must include that row, or the
                ' delete throws before any transaction begins.
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                ' TranMode is raised right after the transaction begins, so any exception from
                ' here on is rolled back in Finally.
                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                TranMode = True
                If DelStr = "-1" Then
                    If Not Ret(0) = "-1" Then
                        StrCommitFld = "0"
                    End If

                    If (Not Ret(0) = "-1") Then
                        dsTran = objTDll.FnXMLToDS(Ret(1))

                        For IntVald = 0 To dsTran.Tables(0).Rows.Count - 1

                            ddd = objTDll.FNReadResource(dsTran.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                            Dim StrMsphere As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsTran.Tables(0).Rows(IntVald).Item("VALUE"), ddd)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsTran.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", StrMsphere)
                            Ret(0) = "0"
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next IntVald
                    Else
                        ' A reply other than -1 marks the transaction for rollback through
                        ' StrCommitFld and is answered with E001 and status 1 in Ret.
                        Ret = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                        If Not Ret(0) = "-1" Then
                            StrCommitFld = "0"
                        End If

                        If Ret(0) = "-1" Then

                            If Not Ret(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                            If Ret(0) = "-1" Then
                                ' Success appends P002 and builds the reply XML from ds.
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                                Ret(0) = "-1"
                                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                strerrmsg = Ret(1)
                                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            ' E001 is reported with Ret(0) set to 1, but the caller sees
                            ' strResult(0), which the rollback below sets to 0.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                            Ret(0) = "1"
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If

                Else
                    Ret = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not Ret(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If Ret(0) = "-1" Then
                        If Not Ret(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If Ret(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"))
                            Ret(0) = "-1"
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = Ret(1)
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"))
                        Ret(0) = "1"
                        Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
                ' Commit or rollback happens exactly once here, and clearing TranMode afterwards
                ' stops the Finally block from rolling back again. The returned status is
                ' strResult(0), -1 on commit and 0 on rollback, while Ret supplies only the reply
                ' XML.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    TranMode = False
                    strResult(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    TranMode = False
                    strResult(0) = "0"
                End If

                strResult(1) = Ret(1)
                Return strResult

            Catch ex As Exception
                Throw
            Finally
                If TranMode = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                objtxn.FuncCloseConnection(strUnqID)

            End Try
        End Function
        ''' <summary>
        ''' Looks up the description for the shared strSellerCode and copies SellerCode from the
        ''' first returned row into a DSellerCode column added to FAM_tMasterCreation. The column is
        ''' added only on a -1 reply, and DataColumnCollection.Add throws if the column already
        ''' exists, so this runs once per DataSet. On any other reply dsDesc stays empty and the
        ''' copy below throws.
        ''' </summary>
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            Try
                Dim StrDesc(2) As String
                Dim dsDesc As New DataSet
                StrDesc = objdal.FnGetDesc(strUnqID, strSellerCode)
                If StrDesc(0) = "-1" Then
                    dsDesc = objTheDll.FnXMLToDS(StrDesc(1))
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If
                ds.Tables("FAM_tMasterCreation").Rows(0).Item("DSellerCode") = dsDesc.Tables(0).Rows(0).Item("SellerCode")
            Catch ex As Exception
                Throw
            End Try
        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim ColARG_StrARRY As New Collection
                Dim ARG_StrARRY As New Collection
                Dim dd As New DataSet

                ' Parsing into ds refreshes strUnqID and strconn for the connection opened next.
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)

                If strPurpose = "LCharge" Then
                    ' If the PrdID column is missing, strPrdId keeps whatever value the shared
                    ' field already holds.
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                        If (ds.Tables("CUS_tShrAcctMst").Rows.Count) > 0 Then
                            ' A DBNull PrdID and an empty table both fall back to the literal
                            ' Manual.
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) = True Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If

                    ' Parameter names and values go into two collections in the same order, so the
                    ' name at each position pairs with the value at that position.
                    ColARG_StrARRY.Add("@P_PrdID")
                    ARG_StrARRY.Add(strPrdId)
                End If
                ' FuncInitComp is called before each list request.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ARG_StrARRY, ColARG_StrARRY)
                Dim strListXml As String = objTDll.FnDSToXML(DsObj)

                Return (strListXml)
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Responds to a change on the screen control named by ctrlname. TXTConstCode validates the
        ''' constitution code, CBOCustomerType redraws the control layout, and TXTPrdID validates
        ''' the product, fills the repatriation flag and share type, and builds the charge id list.
        ''' A failed validation adds a V002 message naming the field by its caption and sets status
        ''' 0, and the reply is always built from dsRtn.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim dsMemDet, dsPrDet As DataSet, strConsVal, strYes, strmsgval As String
                Dim StrRtnFnCName(2) As String
                dsMemDet = New DataSet
                ' strLclRet is a shared field; its status defaults to -1 here, and only a failed
                ' lookup below changes it to 0.
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' PrdID is read for every control, so the request must carry a CUS_tShrAcctMst row
                ' even for events that do not use it.
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                Dim strConsCode As Object = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' Runs only when ConstCode is not empty and the event came from TXTConstCode;
                ' because ctrlname holds one value, at most one of the three control blocks in
                ' this method applies.
                If (strConsCode <> "" And (ctrlname = "TXTConstCode")) Then
                    strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, strConsCode)
                    If strLclRet(0) = "-1" Then
                        dsMemDet = objTDll.FnXMLToDS(strLclRet(1))
                        ' Only the exact text Individual gives I; any other ConstType gives O,
                        ' which Fntask uses to disable, hide and row-hide its controls.
                        If dsMemDet.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            strConsVal = "I"
                        Else
                            strConsVal = "O"
                        End If
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsMemDet.Tables(0).Rows(0).Item("ConstType")

                        ' FntaskMember runs before Fntask because it drops and rebuilds TBLOMTASK,
                        ' while Fntask only appends rows; in the other order Fntask's rows would
                        ' be lost. A CustomerType other than Member or Non Member leaves TBLOMTASK
                        ' as the request sent it, and Fntask appends to that.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If
                        Call Fntask(dsRtn, "", strConsVal)

                    Else
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        ' The field's caption from _ScrXmlCaption fills the parameter of the V002
                        ' text, so the message names the field the user sees.
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strmsgval = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsgval)
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                If ctrlname = "CBOCustomerType" Then

                    ' Reads the CustomerType text as sent in this request to choose between the
                    ' member and non-member layouts.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If
                    Call Fntask(dsRtn, "", "I")

                End If
                If (Not (strPrdId = "") And ctrlname = "TXTPrdID") Then

                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                    If strLclRet(0) = "-1" Then
                        Dim dsMemType As New DataSet
                        ' FuncCUS_sSelShrMemType returns XML directly rather than a status array;
                        ' its first row supplies the repatriation flag and the short product
                        ' description shown as ShrType.
                        dsMemType = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")))
                        If dsMemType.Tables.Count > 0 Then

                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsMemType.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsMemType.Tables(0).Rows(0).Item("PrdShrtDesc")
                            ' Uses the type saved by an earlier TXTConstCode event; if ConstypeHdn
                            ' is anything but Individual, the O layout is applied.
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                strConsVal = "I"
                            Else
                                strConsVal = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                Call FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                Call FntaskMember(dsRtn, "NonMem")
                            End If
                            Call Fntask(dsRtn, "", strConsVal)

                        End If
                        ' Charge ids for the product are fetched; on status -1 they replace the
                        ' ChargeId value in the first CUS_tAcctCharges row, which must exist.
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))

                            ' Builds a pipe-separated list that replaces the existing ChargeId
                            ' value. Example: rows C1, C2 and C3 give "C1|C2|C3", with no
                            ' separator after the last.
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += (dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") & "|")
                                End If
                            Next inti
                        End If
                        ' Status is -1 after a valid product, even if the charge lookup did not
                        ' return -1.
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strmsgval = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsgval)
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If

                End If

                ' Slot 1 is overwritten with the reply XML, so message text placed there above
                ' reaches the caller only as strerrmsg inside that XML.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#Region "Apply Task DataSet"
        ''' <summary>
        ''' Appends one TBLOMTASK row per control through FnTaskGroup, covering the same seventeen
        ''' controls, from CBOEducation to btnAddToGRDDetail, in each of four layouts chosen by mode
        ''' and by the constitution letter strCons. TBLOMTASK and its seven columns must already
        ''' exist, as FntaskMember creates them, and the DataSet is changed in place.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet

            Try

                Dim Is_OutTkn As Boolean = False

                ' U and H both become ReadOnly, and any other mode, including the empty default,
                ' gets an editable layout; for example, Fntask(ds, "H", "O") writes n, n, y, y, n
                ' for each control.
                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"
                ' AM first adds enabled, visible and read-only rows for TXTConstCode and TXTPrdID,
                ' then continues with an editable layout, since AM is not turned into ReadOnly.
                If strmode = "AM" Then
                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", IsNewDataRow:=True)
                End If
                If Not strmode = "ReadOnly" Then

                    If strCons = "I" Then

                        FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", IsNewDataRow:=True)

                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", IsNewDataRow:=True)



                        FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", IsNewDataRow:=True)

                    Else

                        FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", IsNewDataRow:=True)

                        FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", IsNewDataRow:=True)


                        FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", IsNewDataRow:=True)

                    End If

                Else
                    If strCons = "I" Then

                        FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", IsNewDataRow:=True)

                        FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", IsNewDataRow:=True)


                        FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", IsNewDataRow:=True)

                    Else

                        FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", IsNewDataRow:=True)

                        FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", IsNewDataRow:=True)


                        FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", IsNewDataRow:=True)

                    End If
                End If

            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Rebuilds TBLOMTASK from scratch and fills rows for the account-level controls by
        ''' customer type: Mem shows them, with the repatriation controls shown or hidden by
        ''' WhetherRepatriate, and NonMem hides them along with their rows.
        ''' DataTableCollection.Remove throws when the table is absent, so the incoming DataSet must
        ''' already contain TBLOMTASK. Run this before Fntask, which appends to the table built
        ''' here.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim Is_OutTkn As Boolean = False
                Dim Dc As DataColumnCollection
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' This first row is added blank and stays blank, because every FnTaskGroup call
                ' below passes IsNewDataRow and so writes a new row after it.
                Dim dr As DataRow = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(dr)
                Dc = ds.Tables("TBLOMTASK").Columns
                With Dc
                    ' All seven columns are strings, matching the one-character flags and control
                    ' ids that FnTaskGroup writes.
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With
                ' strAcctID holds a mode word here: Mem gives ShowMemDet, NonMem gives HideMemDet,
                ' and anything else leaves it empty, so no control rows are written.
                Dim strAcctID As String = ""
                If strCusType = "Mem" Then
                    strAcctID = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strAcctID = "HideMemDet"
                Else
                    strAcctID = ""
                End If

                ' U and H select the read-only variant; the calls in this class pass no mode, so
                ' they get the editable one.
                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"
                If strAcctID = "ShowMemDet" Then

                    ' In the read-only member layout nothing is enabled, and LBLAcctID and
                    ' CBOWhetherRepatriate are also marked read-only.
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", IsNewDataRow:=True)


                        ' Compares WhetherRepatriate in the first CUS_tShrAcctMst row with the
                        ' exact text Yes; any other value hides the six repatriation controls and
                        ' their rows.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", IsNewDataRow:=True)
                        Else

                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", IsNewDataRow:=True)


                        End If
                    Else

                        ' Editable member layout: the same controls are enabled and visible, with
                        ' LBLAcctID and CBOWhetherRepatriate still read-only.
                        FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", IsNewDataRow:=True)


                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", IsNewDataRow:=True)
                        Else

                            ' Unlike the read-only layout, the hidden repatriation controls stay
                            ' enabled here, but they are invisible and their rows are hidden.
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", IsNewDataRow:=True)

                        End If
                    End If

                ElseIf strAcctID = "HideMemDet" Then
                    FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", IsNewDataRow:=True)

                    FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", IsNewDataRow:=True)

                End If


            Catch ex As Exception
                Throw
            End Try

        End Function
#End Region

#Region "Generate Sequance Number"

        ''' <summary>
        ''' Each FuncGetXMLString call in this class passes this schema, and FnFetchFrmDB copies it
        ''' to objBL before fetching.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return Me._ScrXmlSchema
            End Get
            Set(ByVal value As String)
                Me._ScrXmlSchema = value

            End Set
        End Property
        ''' <summary>
        ''' Read by FnReadCaption to name the field in V002 messages, and copied to objBL in the V
        ''' branch of FnFetchFrmDB.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return Me._ScrXmlCaption
            End Get
            Set(ByVal value As String)
                Me._ScrXmlCaption = value

            End Set
        End Property

        ''' <summary>
        ''' Returns the next value for a sequence purpose. When GetCurrentValue returns an empty
        ''' string, the sequence is first initialized with the fixed arguments shown and the next
        ''' value is taken with the given prefix and suffix; otherwise the next value is taken with
        ''' strlocation as the third argument. In both cases the result is the Value column of the
        ''' first row of the returned XML.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim curVal, nextVal As String
                With objseq
                    ' An empty current value is treated as a sequence that has not been set up
                    ' yet.
                    curVal = .GetCurrentValue(strUnqID, Purpose)
                    If curVal = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        nextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                        Return objTDll.FnXMLToDS(nextVal).Tables(0).Rows(0).Item("Value")
                    Else
                        nextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(nextVal).Tables(0).Rows(0).Item("Value")

                    End If

                End With
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Task Grouping"

        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK: CTLID plus ENABLE, VISIBLE, READONLY,
        ''' ROWHIDE, CLEARCTL and FOCUSTOCTRL. Each flag is the passed character, or an empty string
        ''' when omitted. With IsNewDataRow it always appends a row and writes there; without it, it
        ''' overwrites the last existing row. The table and its columns must already exist.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                    ByVal CtlID As String, _
                                    Optional ByVal yRnEnable As Char = vbNullChar, _
                                    Optional ByVal yRnVisible As Char = vbNullChar, _
                                    Optional ByVal yRnReadOnly As Char = vbNullChar, _
                                    Optional ByVal yRnRowHide As Char = vbNullChar, _
                                    Optional ByVal yRnClearCtl As Char = vbNullChar, _
                                    Optional ByVal FocusToCtlID As String = Nothing, _
                                    Optional ByVal IsNewDataRow As Boolean = False)
            Try
                ' k starts at the last row index. For example, with 3 rows and IsNewDataRow, k
                ' becomes 3, which is not less than Count, so a fourth row is added and filled;
                ' without IsNewDataRow, row 2 is overwritten. On an empty table without
                ' IsNewDataRow, k is -1 and Rows(-1) throws.
                Dim k As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow Then
                    k = k + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= k Then
                        Dim drw As DataRow
                        drw = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(drw)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(k).Item("CTLID") = CtlID

                ' An omitted flag writes an empty string, so it clears any earlier value in that
                ' column rather than keeping it.
                If Not yRnEnable = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("ENABLE") = ""
                End If

                If Not yRnVisible = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("VISIBLE") = ""
                End If

                If Not yRnReadOnly = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("READONLY") = ""
                End If

                If Not yRnRowHide = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("CLEARCTL") = ""
                End If

                ' For strings, VB treats Nothing as equal to the empty string, so both an omitted
                ' and an empty focus id write an empty value.
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(k).Item("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try

        End Function
#End Region
        ''' <summary>
        ''' Reserves a sequence value for a purpose and branch. It reads the next value, hands it
        ''' back through SetNextValue, and returns the Value that SetNextValue reports when its
        ''' Changed column is not 0, otherwise the value it read. For example, if GetNextValue gives
        ''' 105 and SetNextValue answers Changed 1 with Value 106, then 106 is returned. With no
        ''' table or no row in the first reply, it returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim ds, dssave As DataSet
            Dim strCurrentValue As String
            Dim sequence As DataTable
            Try
                ds = New DataSet
                dssave = New DataSet
                With objseq
                    ' The reply XML from GetNextValue is parsed and checked for a table and a row
                    ' before use.
                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            strCurrentValue = ds.Tables(0).Rows(0).Item("Value")
                            dssave = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strCurrentValue, strPurpose, "", strBrID))
                            If Not dssave.Tables(0).Rows(0).Item("Changed") = "0" Then
                                strCurrentValue = dssave.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strCurrentValue
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try

        End Function

        ''' <summary>
        ''' Returns the Value of the first row that GetNextValue gives for the purpose and the
        ''' branch in the shared StrBrId field, without calling SetNextValue. Zero rows return
        ''' Nothing, and a reply with no table throws on Tables(0), since only the row count is
        ''' checked.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
            Dim ds, dssave As DataSet
            Dim strCurrentValue As String
            Dim sequence As DataTable
            Try
                ds = New DataSet
                dssave = New DataSet
                With objseq
                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, StrBrId))

                    If (ds.Tables(0).Rows.Count > 0) Then
                        strCurrentValue = ds.Tables(0).Rows(0).Item("Value")
                        Return strCurrentValue
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try

        End Function
#Region "Add Address"
        ''' <summary>
        ''' Stamps approval and audit columns onto every row of the ITEMDET table in the given XML
        ''' and returns it in attribute format. NC, GC and A set approval fields according to
        ''' FnChkApprv's status, plus PURPOSE, ID and SUBID; MC sets only the last-modified pair.
        ''' FnChkApprv uses the shared strUnqID and StrMnuId, so the request must already have been
        ''' parsed by FnAssgnEvToStr.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, _
                                    ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim dsCust As New DataSet
                Dim StrRet(2) As String
                Dim strAllDtls As String
                Dim dtAddrss As New DataTable
                ' ITEMDET must be a table in the parsed XML, since every stamp below addresses it
                ' by name.
                dsCust = objTDll.FnXMLToDS(strAddsXml)
                If Oprtn = "NC" Or Oprtn = "GC" Then

                    StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    ' Status 0 stamps an automatic approval with the access date. Otherwise the
                    ' record is marked not approved and sent to edit, and the empty values only
                    ' create the LSTAPPRVDBY, LSTAPPRVDDT and REJECT columns, because FnAssignToDS
                    ' skips empty values when writing rows.
                    If StrRet(0) = "0" Then
                        Call FnAssignToDS(dsCust, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        Call FnAssignToDS(dsCust, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(dsCust, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dsCust, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dsCust, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        Call FnAssignToDS(dsCust, "LSTAPPRVDBY", "", "ITEMDET")
                        Call FnAssignToDS(dsCust, "LSTAPPRVDDT", "", "ITEMDET")
                        Call FnAssignToDS(dsCust, "APPROVE", "N", "ITEMDET")
                        Call FnAssignToDS(dsCust, "REJECT", "", "ITEMDET")
                        Call FnAssignToDS(dsCust, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    Call FnAssignToDS(dsCust, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(dsCust, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(dsCust, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    'Modify
                    Call FnAssignToDS(dsCust, "LSTMODBY", AccessdBy, "ITEMDET")
                    Call FnAssignToDS(dsCust, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then

                    ' Unlike NC and GC, A marks the record approved on both outcomes; status 0
                    ' only adds the Auto approver and the approval date.
                    StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If StrRet(0) = "0" Then
                        Call FnAssignToDS(dsCust, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        Call FnAssignToDS(dsCust, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        Call FnAssignToDS(dsCust, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dsCust, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dsCust, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        Call FnAssignToDS(dsCust, "APPROVE", "Y", "ITEMDET")
                        Call FnAssignToDS(dsCust, "REJECT", "N", "ITEMDET")
                        Call FnAssignToDS(dsCust, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    Call FnAssignToDS(dsCust, "PURPOSE", Purp, "ITEMDET")
                    Call FnAssignToDS(dsCust, "ID", KeyFldID, "ITEMDET")
                    Call FnAssignToDS(dsCust, "SUBID", SubID, "ITEMDET")
                End If

                ' Applied for every operation tag, including tags that match none of the branches
                ' above.
                Call FnAssignToDS(dsCust, "CRTDBY", AccessdBy, "ITEMDET")
                Call FnAssignToDS(dsCust, "CRTDDT", AccessdDt, "ITEMDET")
                strAllDtls = objTDll.FnXMLInAttrFrmt(dsCust)
                Return strAllDtls

            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Ensures that a string column ItmName exists in the named table and writes ItmVal to
        ''' every row. The table is looked up by name through the string argument; the callers here
        ''' pass ITEMDET.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim l As Integer
            Try
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For l = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        ' Empty values are skipped, so a column created for an empty value stays
                        ' DBNull on every row, and an existing column keeps its earlier values.
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(l).Item(ItmName) = ItmVal.ToString()
                        End If
                    Next l
                Else
                    For l = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(l).Item(ItmName) = ItmVal.ToString()
                        End If
                    Next l
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds a string column to the first table and sets it on the first row only.
        ''' DataColumnCollection.Add throws if the column already exists, and Rows(0) needs at least
        ''' one row, so this suits only a column not yet present.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Has the same effect as FnAssignToDS, but finds the column by scanning names with the =
        ''' operator instead of Columns.Contains. It then writes a non-empty value to every row of
        ''' the table looked up by StrTblNum.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim Curcol As Integer
            Dim bln_ColExists As Boolean = False
            Try
                ' Exit For stops the scan at the first column whose name matches exactly.
                For Curcol = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(Curcol).ColumnName = strItmName Then
                        bln_ColExists = True
                        Exit For
                    End If
                Next Curcol
                ' The column is added only when the scan found no match.
                If bln_ColExists = False Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If

                For Curcol = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(Curcol).Item(strItmName) = strItmVal.ToString()
                    End If
                Next Curcol

            Catch ex As Exception
                Throw
            Finally

            End Try

        End Function
    End Class

End Namespace
