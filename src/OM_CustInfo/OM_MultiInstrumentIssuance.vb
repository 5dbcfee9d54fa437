Imports System
Imports System.Data
Imports System.Xml

Imports WELNONOFRW.FRW
Imports TTDataAccess.FRW

Namespace OM_CustInfo
''' <summary>
''' Handles a screen that records a group of instruments under one header, keyed by business date
''' and instrument group ID. It moves the screen's XML between a DataSet, the pending-approval store
''' behind objApprval, and the database calls on objDal. Each public entry point first parses the
''' incoming XML into ColnEntVar and dsDep and loads the shared string fields: operation tag, menu,
''' user, branch, business date, language and a connection key. Those fields therefore reflect only
''' the latest call. FnFetchFrmDB, FnSetToDB and FnDeleteFrmDB open a connection under that key,
''' branch on the operation tag, close the connection in Finally, and return a string array whose
''' slot 0 is usually "-1" for success or "0" for failure, with slot 1 holding the rebuilt screen
''' XML and messages. FnSetToDB keys its connection on strUnqID, while fetch and delete use
''' strUniqueID.
''' </summary>
Public Class OM_MultiInstrumentIssuance
    Dim cul As New System.Globalization.CultureInfo("hi-IN", True)
    Dim strApprove As String
    Dim strReject As String
    Dim DsVald As DataSet 'To store output of Alpha Business Validations
    Dim dsGLHd As DataSet 'To store output of GL Heads for Account productdsXOutput 
    Dim dsDum As DataSet ' dummy dataset
    ''' <summary>
    ''' Working DataSet for the current call. Each entry point replaces it with a freshly parsed
    ''' copy, and Approve in FnSetToDB overwrites it with the copy held in the pending-approval
    ''' store.
    ''' </summary>
    Dim dsDep As DataSet
    Dim dsRtn As DataSet
    Dim dsAdd As DataSet
    Dim dsApproval As DataSet
    Dim dsHdrUnqDet As DataSet
    Dim dsResult As DataSet 'To store output of Alpha Business Validations
    Dim dsHdrDet As DataSet 'To store the xml content before modifcation
    ''' <summary>
    ''' Event and entity collections filled by FuncGetXMLString. Values such as evMnuId are read
    ''' back through FnRtnEntColValue, and the same collections are handed to FuncSetXMLString to
    ''' rebuild the reply XML.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' strOperation comes from evOprtnTag. FnFetchFrmDB handles N, M, U and V; FnSetToDB handles
    ''' NC, MC, A and R.
    ''' </summary>
    Dim strOperation As String, colParam As Collection, strMnuId, strPKID, strScrMnVal, strScrKeyVal, strOprBrID As String
    Dim StrDispFld, strCrtdDtTime, strScrChangXML, _ScrXmlSchema, strMode, strCrtdBy, snd2edit As String
    Dim strCrtdDt As String
    Dim strBusnDt As String
    Dim strVchEntry As String
    ''' <summary>
    ''' Declared with upper bound 2, so it has three slots. Whole arrays returned by other calls are
    ''' later assigned to it, so its length then follows whatever was returned.
    ''' </summary>
    Dim strLclRet(2) As String, inti, intj As Integer
    Dim strCyID As String
    Dim strVchNo As String
    Dim strVchType As String
    Dim strTxnID, strIDHFetch As String
    Dim strFASTxnID As String
    Dim strFASID() As String
    Dim strBsnsXML As String
    Dim strDelXml As String
    Dim strBrID As String
    Dim strGLHeadXML As String
    Dim stroprID As String

    Dim strPrdID, strSellerCode, strAssetType, StrInvoiceNo, StrDateOfPurchase, StrDateOfInstall, StrQty As String
    Dim StrPriceForQty, StrTotalPrice, StrGuranteePeriod, StrGuranteeExpDate, StrServiceProvider, strProvForDepre As String
    Dim strClosureMode, strClosureDate, StrSplRmk1, StrSplRmk2 As String


    Dim AllowOverride, stredit As String
    Dim strHist As String
    Dim strAccountID As String
    Dim StrCommitFld As String
    Dim Strsnd2edit As String
    Dim strOPRTN As String
    Dim strAcctID As String
    Dim intInsGrp As Integer
    Dim intIBTNo As Integer 'IBT changes
    Dim strsetlmntID As String
    Dim strHdrPK As String
    Dim strJVNo As String
    Dim XMLSchema, ScrCaptnSchema As String
    Dim StrErrMsg As String
    Dim strResult() As String
    ''' <summary>
    ''' strUniqueID is menu + user + date-time with no spaces removed. It keys the connection and
    ''' transaction in fetch, delete and list calls.
    ''' </summary>
    Dim strUserID, strLogDt, strUniqueID, strConn As String
    ''' <summary>
    ''' strUnqID is user + menu + date-time with every space removed, built in a different order
    ''' from strUniqueID. It keys every objTxn call in FnSetToDB.
    ''' </summary>
    Dim strUnqID As String
    Dim XMLStr As String
    Dim ObjILP As New clsInstLdgrPosting
    Dim tranmode1 As String
    Dim tranmode2 As Boolean
    Dim strLinkID, strScrID, strMsgID As String
    ''' <summary>
    ''' In FnSetToDB and FnDeleteFrmDB, "Y" means the open transaction must be rolled back rather
    ''' than committed. Each of those methods clears it near its start.
    ''' </summary>
    Dim strLang, strTxnFlg As String
    Dim strSendToEdit As String
    Dim strAppTag, strOprtnType As String
    Dim StrPrdType As String
    Dim strMsgs As String
    ''' <summary>
    ''' Set from the SAM_tMultiTransactions table as it is named in the parsed DataSet. It is used
    ''' to address the header row when a new group ID is written and when the TxnId caption is read.
    ''' </summary>
    Dim strTName As String
    Dim strPendingApp, strActualApp As String
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    ''' <summary>
    ''' When ParentMnuId is not empty, this XML is stored in the pending-approval store under the
    ''' parent menu with the same date|group key, ahead of this screen's own record.
    ''' </summary>
    Dim _ParentXML As String
    '''    Declare the BL Object
    Dim objBL As New WELNONO.CustInfo.BL.BL_MultiInstrumentIssuance
    '''    Declare the DAL Objects
    Dim objDal As New WELNONO.CustInfo.DAL.DAL_MultiInstrumentIssuance
    Dim objDraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDmdChrg As New clsDmdChrgCalc
    Dim ObjIntCalc As New clsIRC_IntRoutine
    Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation
    Dim objBLCom As New clsBLBusnValidation
    Dim objDALCom As New clsDALBusnValidation
    Dim objBsnscmp As New clsBusnsOprtnComp
    Dim objBnkSys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objBnkSysGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objVchEntry As New WELNONO.FAS.clsDAL_VoucherEntry
    Dim ObjApprptn As New WELNONO.DALAppropriation.clsDALAppropriation
    Dim ObjAutoRen As New clsAutoRenewal '*** 11/08/2013

    Dim objReports As New WELNONO.DAL_Reports.DAL_Report
    Dim objViewReport As New WELNONO.OM_Reports.Report
    Dim StrtblNm, StrFldNm, strerrmsg1, StrMsgParam, StrRptCode As String

    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call here except the V fetch, and to FnReadCaption.
    ''' It must be set before any entry point is called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        'Exposed Property for Screen XML Writer 
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    Public Property ScrXmlCaption() As String
        'Exposed Property for Screen XML Caption
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property

    ''' <summary>
    ''' Together with ParentMnuId and ParentXML, this lets NC and MC commits store a parent screen's
    ''' record beside this one.
    ''' </summary>
    Public Property ParentScrId() As String  'To save parent xml to unauthorized
        'Exposed Property for Screen XML Writer 
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String  'To save parent xml to unauthorized
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String  'To save parent xml to unauthorized
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

    '''*************************************************************************
    '''Purpose:   This function will generate Previous codes and return the code
    '''Inputs:    Branch, Currency
    '''Outputs:   
    '''Revision:                

    Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        ' Asks the sequence creator for the next value for strPurpose, optionally per branch, and
        ' returns the Value column of the first row. If the reply has no table or no row, the
        ' function reaches its end and returns Nothing.
        Try
            Dim tmpDS As New DataSet()
            Dim tmpdsGenCode As New DataSet()
            Dim strCode As String
            tmpDS = objTdll.FnXMLToDS(objseq.GetNextValue(strunqid, strPurpose, strBrID), "")
            If tmpDS.Tables.Count > 0 Then
                If tmpDS.Tables(0).Rows.Count > 0 Then
                    strCode = tmpDS.Tables(0).Rows(0).Item("Value")
                    Return strCode
                End If
            End If
        Catch Exp As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Re-checks a previously generated code. SetNextValue receives the current value, and when the
    ''' returned Changed flag is anything other than "0", the returned Value replaces it; otherwise
    ''' strCurVal is returned unchanged. It reads Tables(0).Rows(0) directly, so an empty reply
    ''' raises an exception, which is rethrown.
    ''' </summary>
    Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim tmpDS As New DataSet()
            Dim tmpdsGenCode As New DataSet()
            Dim strCode As String
            tmpdsGenCode = objTdll.FnXMLToDS(objseq.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If tmpdsGenCode.Tables(0).Rows(0)("Changed") <> "0" Then
                strCode = tmpdsGenCode.Tables(0).Rows(0)("Value")
            Else
                strCode = strCurVal
            End If
            Return strCode
        Catch Exp As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data for the screen according to the operation tag: N prepares a new group, M loads
    ''' the pending copy for modification, U returns a pending record by primary key, and V shows
    ''' stored details.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Dim Dstmp, ChkDs As New DataSet
        ' A local array that hides the class field. Its slots start as Nothing, so a tag matching
        ' no case returns Nothing in slot 0.
        Dim strResult(2) As String
        Dim data As Object
        dsDep = New DataSet
        strTxnFlg = ""
        Try
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' Parses the XML again into a new dsDep and loads the shared fields, including
            ' strOperation and strUniqueID. This must run before the connection is opened and
            ' before the Select reads strOperation.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)

            '"|" -> Triggering delimiter
            data = dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt") + "|" + dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID")
            ' The connection is registered under strUniqueID. Every objTxn call in this method
            ' uses the same key, and Finally closes it.
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUniqueID, strConn)
            strTxnFlg = "Y"

            ' The header primary key, which the U case uses to fetch the pending record.
            strPKID = dsDep.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Select Case strOperation
                Case "N" ' During New operation
                    ' Only menus HM18, HM19 and HM20 run the cash-account check for the operating
                    ' branch, currency and business date. Other menus are treated as passing with
                    ' "-1".
                    If strMnuId = "HM18" Or strMnuId = "HM19" Or strMnuId = "HM20" Then
                        strLclRet(0) = objDal.Fn_CSH_sChkCshAcctForBO(strUniqueID, strUserID, dsDep.Tables("TBLCONTROL").Rows(0)("OprBrID"), dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("CyID"), strBusnDt)
                    Else
                        strLclRet(0) = "-1"
                    End If
                    If strLclRet(0) = "-1" Then ' Branc Open for BackDated Transaction
                        dsDep.Tables("TBLCONTROL").Rows(0).Item("Oprtn") = strOperation
                        ' Changes the evTaskName event to HideKeyFlds before the reply is built.
                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "evTaskName", "HideKeyFlds")

                        Dim valInsGrpID As Object

                        ' Draws a new group ID from the INSGRP sequence. The NC commit later
                        ' re-checks it with FuncGenCodeChk and replaces it if the sequence has
                        ' moved on.
                        valInsGrpID = FuncGenCode(strUniqueID, "INSGRP")

                        dsDep.Tables(strTName).Rows(0)("InsGrpID") = valInsGrpID

                        objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")

                        ' Business date and currency are overwritten with the session values
                        ' loaded by FnAsgnXMLToStrVar, not kept from the screen.
                        dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt") = strBusnDt
                        dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("CyID") = strCyID

                        ' The cheque number is prefilled only for menus CCRINDUS and HM18, and
                        ' only when stroprID differs from 654041.
                        If (strMnuId = "CCRINDUS" Or strMnuId = "HM18") And (stroprID <> "654041") Then
                            'Purpose     : Get the Current Instrument Value and put it in the Check No Field
                            Dim ChkNo As String
                            Dim arrChkNoRet() As String

                            ' The OprID of the ledger header row is the key used to look up the
                            ' current instrument value.
                            ChkNo = dsDep.Tables("INT_tInstLdgrHdr").Rows(0)("OprID")
                            arrChkNoRet = objDal.FnREM_sGetCurInstVal(strUniqueID, ChkNo)

                            ' On "-1", the reply XML is parsed. An empty result adds error V017
                            ' and sets slot 0 to "0"; otherwise InvLstNo becomes the cheque
                            ' number.
                            If arrChkNoRet(0) = "-1" Then
                                Dstmp = objTdll.FnXMLToDS(arrChkNoRet(1), "")
                                If Dstmp.Tables.Count <= 0 Then
                                    strResult(0) = "0"
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "ERROR", objTdll.FNReadResource("V017", strLang, "MSG"))
                                Else
                                    dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("CheqNo") = Dstmp.Tables(0).Rows(0)("InvLstNo")
                                End If

                            End If

                            ' Dstmp starts as an empty DataSet, so this write happens only when
                            ' the lookup returned at least one table. It stores the same InvLstNo
                            ' value as above.
                            If Dstmp.Tables.Count > 0 Then
                                dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("CheqNo") = Dstmp.Tables(0).Rows(0)("InvLstNo") ' Fetching the Current Instrument Value and put it in the Check No Field
                            End If

                        End If
                        strResult(0) = "-1"
                    Else
                        strResult(0) = "0"
                        ' When the branch check fails, its own return code is used as the message
                        ' ID for the resource lookup.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strLclRet(0), "VALIDATION", objTdll.FNReadResource(strLclRet(0), strLang, "MSG"))
                    End If
                ' Modify needs the approval check for branch, group ID and business date to return
                ' "-1" before the pending copy is fetched. Any other result ends with message
                ' V194.
                Case "M"
                    Dim valBusnDt, valInsgrpID As Object

                    valInsgrpID = dsDep.Tables(0).Rows(0)("InsgrpID")
                    valBusnDt = dsDep.Tables("SAM_tMultiTransactions").Rows(0)("BusnDt")
                    strLclRet(0) = objDal.FnREM_sChkApproval(strUniqueID, strOprBrID, valInsgrpID, valBusnDt)
                    If strLclRet(0) = "-1" Then
                        If strLclRet(0) = "1" Then    'records which are not Approved cann't be modified
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", objTdll.FNReadResource("V002", "", "MSG"))
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            Return strLclRet
                        End If
                        ' Fetches the pending copy stored under this menu and the date|group key
                        ' built at the top of the method.
                        strResult = objApprval.FnFetchFrmUnAuth(strUniqueID, strMnuId, data, strOprBrID)
                        If strResult(0) = "6" Then ' Invalid User                                 'User is not Validated
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", objTdll.FNReadResource("P010", "en-US", "MSG"))
                            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Else

                            Dim Tmpds As New DataSet()
                            Dim DynTlbr As New DataTable
                            Tmpds = objTdll.FnXMLToDS(strResult(1), "")

                            Dim TmpDyn As DataSet

                            If Tmpds.Tables.Count > 0 Then
                                ' The first cell of the pending entry holds a nested XML document.
                                ' Its second table supplies the grid XML, which is copied into the
                                ' second table of dsDep.
                                TmpDyn = objTdll.FnXMLToDS(Tmpds.Tables(0).Rows(0).Item(0), "")
                                dsDep.Tables(1).Rows(0).Item("DataGrid_GrdXml") = TmpDyn.Tables(1).Rows(0).Item("DataGrid_GrdXml")
                                DynTlbr = dsDep.Tables("TBLCONTROLDEF").Copy

                                Tmpds.Tables.Add(DynTlbr)
                                ' Sets DynTlBrChange on the control row before the reply is built.
                                dsDep.Tables("TBLCONTROLDEF").Rows(0).Item("DynTlBrChange") = "D|Y"
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                                strResult(0) = "-1"
                                Return strResult
                            Else
                                strResult(0) = "0"
                                strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                            End If
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V194", "PROCESS", objTdll.FNReadResource("V194", strLang, "MSG"))
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Return strLclRet
                    End If
                ' Reads the pending record by strPKID, unwraps the nested XML in its first cell,
                ' and returns that document rather than dsDep, after setting the record-status
                ' entries.
                Case "U"
                    Dim tmpDs, tmpDs1 As DataSet
                    strLclRet = objApprval.FnGETUnAuth(strUniqueID, strPKID)
                    tmpDs = objTdll.FnXMLToDS(strLclRet(1), "")
                    tmpDs1 = objTdll.FnXMLToDS(tmpDs.Tables(0).Rows(0).Item(0), "")
                    objBnkSys.FnReturnRecStatusEnt(strUniqueID, strLang, strMnuId, data, ColnEntVar, strOperation, strOprBrID, "N", "N")
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, tmpDs1, StrErrMsg)
                    Return strLclRet

                Case "V"
                    ' Parses the incoming XML again with an empty schema argument, replacing what
                    ' FnAsgnXMLToStrVar produced.
                    objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, "")
                    ' Reads the stored details by operating branch, business date and group ID.
                    ChkDs = objTdll.FnXMLToDS(objDal.FnREM_sViewMultiDDDetails(strUniqueID, strOprBrID, dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt"), dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID")), "")
                    If ChkDs.Tables.Count > 0 Then
                        Dim dsTmpGrid As DataSet
                        dsTmpGrid = ChkDs.Copy()
                        ' The first table is renamed ITEMDET on a copy before being converted to
                        ' attribute-format XML for the grid, so ChkDs keeps its original name.
                        dsTmpGrid.Tables(0).TableName = "ITEMDET"
                        dsDep.Tables(1).Rows(0).Item("DataGrid_GrdXml") = objTdll.FnXMLInAttrFrmt(dsTmpGrid)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTdll.FNReadResource("P001", "en-US", "MSG"))
                        objBnkSys.FnReturnRecStatusEnt(strUniqueID, strLang, strMnuId, data, ColnEntVar, strOperation, strOprBrID, "Y", "N")
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Else
                        ' When no table comes back, message P019 is added and slot 1 ends up
                        ' holding the rebuilt screen XML, because the next line overwrites it.
                        strLclRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTdll.FNReadResource("P019", strLang, "MSG"))
                        strLclRet(1) = StrErrMsg
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    End If
                    Return strLclRet
            End Select
            ' Reached by the N case and by any tag that matches no case. The cases that build
            ' their own reply return earlier.
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch
            Throw
        Finally
            ' Runs on every exit path, including the early returns and a rethrown exception.
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    '''*************************************************************************
    '''Purpose:   This function assigns Event values to String Values
    '''Inputs:    String containing the new & old values, Event Collections,
    '''Outputs:   String Variables containing all the new formed values
    '''Revision:

    Private Function FnAssgnEvToStr(ByVal strXML As String, _
                            ByRef Coln() As Collection, _
                            ByRef DS As DataSet)

        ' Parses strXML into ColnEntVar and DS, then loads creator, timestamp, language, operation
        ' tag, branch and screen fields. strUnqID is creator & menu & date-time with spaces
        ' removed. For example, "AB", "HM18" and "10 30" give "ABHM1810 30", which becomes
        ' "ABHM181030".
        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, StrErrMsg, XMLSchema)

            strConn = objBConfg.GetCnStr

            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' strOPRTN copies evOprtnTag, but the Select in FnSetToDB switches on strOperation,
            ' which FnAsgnXMLToStrVar sets.
            strOPRTN = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strOprBrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUnqID = strCrtdBy & strMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")


        Catch ex As Exception
            Throw

        End Try
    End Function


    '''*************************************************************************
    '''Purpose:   This function set values to Task Collection
    '''Inputs:    Task Dataset, TaskID and set values for all properties of Task
    '''Outputs:   
    '''Revision:

    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                       ByVal CtlID As String, _
                       Optional ByVal yRnEnable As Char = Nothing, _
                       Optional ByVal yRnVisible As Char = Nothing, _
                       Optional ByVal yRnReadOnly As Char = Nothing, _
                       Optional ByVal yRnRowHide As Char = Nothing, _
                       Optional ByVal yRnClearCtl As Char = Nothing, _
                       Optional ByVal FocusToCtlID As String = Nothing, _
                       Optional ByVal IsNewDataRow As Boolean = False)

        ' Writes one control's UI flags into TBLOMTASK. By default the last existing row is
        ' overwritten; with IsNewDataRow, a new row is appended first. Any flag left at Nothing is
        ' stored as an empty string.
        Try
            ' With an empty table and IsNewDataRow False, rNo is -1, and the first row access
            ' below raises an exception, which is rethrown.
            Dim rNo As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow = True Then
                rNo = rNo + 1
                ' After the increment, rNo equals Rows.Count, so this test always holds and a row
                ' is always added. For example, with 3 rows, rNo becomes 3 and the new fourth row
                ' sits at index 3.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= rNo Then
                    Dim r As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(r)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(rNo)("CTLID") = CtlID
            ' For Char, Nothing is Chr(0), so passing Chr(0) explicitly is treated the same as
            ' omitting the flag.
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rNo)("ENABLE") = yRnEnable
            Else : dsTask.Tables("TBLOMTASK").Rows(rNo)("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rNo)("VISIBLE") = yRnVisible
            Else : dsTask.Tables("TBLOMTASK").Rows(rNo)("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rNo)("READONLY") = yRnReadOnly
            Else : dsTask.Tables("TBLOMTASK").Rows(rNo)("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rNo)("ROWHIDE") = yRnRowHide
            Else : dsTask.Tables("TBLOMTASK").Rows(rNo)("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rNo)("CLEARCTL") = yRnClearCtl
            Else : dsTask.Tables("TBLOMTASK").Rows(rNo)("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(rNo)("FOCUSTOCTRL") = FocusToCtlID
            Else : dsTask.Tables("TBLOMTASK").Rows(rNo)("FOCUSTOCTRL") = ""
            End If

        Catch Exp As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Commits screen changes according to the operation tag: NC saves a new group, MC saves a
    ''' modification, A approves and R rejects. Each case runs inside one transaction keyed by
    ''' strUnqID.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strLocalRetArr(2) As String
            ' Loads strOperation, strMnuId, strOprBrID and the other shared fields. The Select
            ' below and every call that takes the menu or branch depend on them.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            strTxnFlg = ""
            Dim strResult(2) As String
            Dim strLocalRet As String
            Dim strXml1 As String
            Dim Var As String
            Dim data, ChkStr As String
            Dim hdr As String
            Dim strNewXml As String, strPKID As String
            Dim strAcctID As String
            ' Builds strUnqID and the creator and timestamp fields. This must come before the
            ' connection is opened under strUnqID.
            FnAssgnEvToStr(strXml, ColnEntVar, dsDep)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            ' strXml is rebuilt from the parsed DataSet, so the MAINTAG payloads below match dsDep
            ' rather than the raw input.
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUnqID, strConn)

            '"|" -> Triggering delimiter
            hdr = dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt") + "|" + dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID")

            Select Case strOperation
                Case "NC"
                    StrDispFld = strCrtdBy
                    ' Snapshot of the header that is stored in the pending-approval store. It is
                    ' taken again if the group ID changes below.
                    strXml1 = objTdll.FnDSToXML(dsDep)
                    Var = strXml
                    ' The DAL insert and update calls expect the screen XML wrapped in a MAINTAG
                    ' root.
                    Var = "<MAINTAG>" & Var & "</MAINTAG>"


                    objTxn.FuncBeginTransaction(strUnqID)

                    ' Inserts the group into the main tables. Any result other than "-1" rolls
                    ' back at once and returns E001.
                    strResult = objDal.FnREM_sInsMultiDDDetails(strUnqID, Var)


                    If strResult(0) <> "-1" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Return strResult
                    End If

                    ' Re-checks the group ID issued at fetch time. If the sequence returns a
                    ' different value, the header and the snapshot take the new ID, and message
                    ' P010 reports it.
                    ChkStr = FuncGenCodeChk(strUnqID, dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID"), "INSGRP")
                    If dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID") <> ChkStr Then
                        dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID") = ChkStr : strXml1 = objTdll.FnDSToXML(dsDep)
                        ' The TxnId caption from the schema is read and passed twice, joined by
                        ' "|", as the parameters of message P010.
                        Var = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(XMLSchema, strTName, "TxnId")
                        Var = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam((Var & "|" & Var), objTdll.FNReadResource("P010", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", Var & " : " & ChkStr)
                    End If
                    ' With a parent menu: if the parent has no pending entry yet (fetch returns
                    ' "0"), the parent XML is inserted first, and this record is inserted only if
                    ' that insert returned "-1". If the parent entry already exists, only this
                    ' record is inserted. Any failed insert sets strLocalRet to "0".
                    If _ParentMnuId <> "" Then
                        strResult = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, hdr, strOprBrID)
                        If strResult(0) = "0" Then
                            strResult = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, ParentXML)
                            If strResult(0) = "-1" Then
                                strResult = objApprval.FnInsertUnAuth(strUnqID, strMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strXml1)
                                If strResult(0) <> "-1" Then
                                    strLocalRet = "0"
                                End If
                            Else
                                strLocalRet = "0"
                            End If
                        Else
                            strResult = objApprval.FnInsertUnAuth(strUnqID, strMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strXml1)
                            If strResult(0) <> "-1" Then
                                strLocalRet = "0"
                            End If
                        End If
                    Else
                        strResult = objApprval.FnInsertUnAuth(strUnqID, strMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strXml1)
                        If strResult(0) <> "-1" Then
                            strLocalRet = "0"
                        End If
                    End If

                    ' strTxnFlg is cleared at the top and not set in this case, so the outcome
                    ' rests on strLocalRet. Commit reports P006; rollback reports E001.
                    If strTxnFlg = "Y" Or strLocalRet = "0" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"))
                    End If
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Return strResult

                ' Modify commit. FnChkApprv returning "0" rolls back immediately with E001.
                ' Otherwise the main tables are updated and the pending entry is created or
                ' refreshed.
                Case "MC"

                    StrDispFld = strCrtdBy
                    Var = strXml
                    Var = "<MAINTAG>" & Var & "</MAINTAG>"

                    objTxn.FuncBeginTransaction(strUnqID)
                    strResult = objApprval.FnChkApprv(strUnqID, strMnuId)
                    If strResult(0) = "0" Then   'Checking the whether the transaction has to treated as Unauth or not
                        strTxnFlg = "Y"
                        objTxn.FuncRollbackTransaction(strUnqID)
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                        Return strResult
                    Else
                        strXml1 = objTdll.FnDSToXML(dsDep)
                        ' Looks up an existing pending entry before the main update. Its result
                        ' selects between a fresh insert and FnUpdateUnAuth below.
                        strLocalRetArr = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuId, hdr, strOprBrID)

                        'Main DB will be updated.
                        strResult = objDal.FnREM_sUpdMultiDDDetails(strUnqID, Var, strOperation)

                        If strResult(0) = "0" Then   'Checking the whether the transaction has to treated as Unauth or not
                            strTxnFlg = "Y"
                        End If

                        ' A "0" lookup means nothing is pending, so the entry is inserted, with
                        ' parent handling like NC. Otherwise the existing entry is overwritten.
                        ' Any step returning "0" sets the rollback flag.
                        If strLocalRetArr(0) = "0" Then
                            If _ParentMnuId <> "" Then  'To save parent xml to unauthorized
                                strResult = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, hdr, strOprBrID)
                                If strResult(0) = "0" Then
                                    strResult = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, _ParentXML)
                                    If strResult(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If
                                    If strResult(0) = "-1" Then
                                        ' ''This insert is for approval purpose purpose to fetch the main xml 
                                        strResult = objApprval.FnInsertUnAuth(strUnqID, strMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strXml1)
                                        If strResult(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                    End If
                                Else
                                    ' ''This insert is for approval purpose purpose to fetch the main xml 
                                    strResult = objApprval.FnInsertUnAuth(strUnqID, strMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strXml1)
                                    If strResult(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If
                                End If
                            Else
                                'This insert is for approval purpose purpose to fetch the main xml 
                                strResult = objApprval.FnInsertUnAuth(strUnqID, strMnuId, hdr, strOprBrID, StrDispFld, strCrtdBy, strCrtdDtTime, strXml1)
                                If strResult(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If
                            End If
                        Else
                            ' ''This insert is for approval purpose purpose to fetch the main xml 
                            strResult = objApprval.FnUpdateUnAuth(strUnqID, strMnuId, hdr, strOprBrID, StrDispFld, strXml1, strCrtdBy, strCrtdDtTime)
                            If strResult(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                        End If
                        ' Success requires the last pending-store call to return "-1" and no
                        ' earlier step to have flagged rollback. Slot 0 is then set to match the
                        ' message.
                        If strResult(0) = "-1" AndAlso strTxnFlg <> "Y" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                            strResult(1) = StrErrMsg : strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg) : strResult(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            strResult(1) = StrErrMsg : strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg) : strResult(0) = "0"
                        End If

                        If strTxnFlg = "Y" Then
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        Return strResult
                    End If
                ' Approval. FnApprove's code decides whether this is the final approval, which
                ' updates the main tables, posts ledgers and removes the pending entry, or some
                ' other routing outcome.
                Case "A"
                    Dim inti, intj As Integer
                    Dim dstocrt, dstonew As DataSet
                    Dim strInsGrp As String

                    ' Date and group are taken before dsDep is replaced by the stored copy, so
                    ' ledger posting uses the values from the incoming screen.
                    strBusnDt = dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt")
                    strInsGrp = dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID")

                    Var = strXml
                    Var = "<MAINTAG>" & Var & "</MAINTAG>"

                    objTxn.FuncBeginTransaction(strUnqID)
                    strResult = objApprval.FnApprove(strUnqID, strMnuId, hdr, strOprBrID, strCrtdBy, strCrtdDtTime)

                    ' Any code other than 1 or 2 sets the rollback flag. For example, code 3 rolls
                    ' back, reports P007, and returns "3" in slot 0.
                    If strResult(0) <> "1" And strResult(0) <> "2" Then 'means there is more no: of level for approval
                        strTxnFlg = "Y"
                    End If

                    If strResult(0) = "1" Then
                        dstocrt = New DataSet
                        dstonew = New DataSet
                        dstocrt = objTdll.FnXMLToDS(strResult(1), "")
                        ' The first cell of the pending entry holds the stored screen XML. It
                        ' becomes dsDep, so the reply shows the approved copy.
                        dstonew = objTdll.FnXMLToDS(dstocrt.Tables(0).Rows(0).Item(0), "")
                        dsDep = dstonew.Copy()

                        'Main DB will be updated.
                        strResult = objDal.FnREM_sUpdMultiDDDetails(strUnqID, Var, strOperation)

                        If strResult(0) = "-1" Then

                            'On successful updation Account Ledger Posting will be done
                            objDal.FNREM_sAutoPostLdgrIns(strUnqID, strOprBrID, strBusnDt, strCrtdBy, strInsGrp)

                        End If
                        If strResult(0) = "0" Then   'Checking the whether the transaction has to treated as Unauth or not
                            strTxnFlg = "Y"
                        End If

                        ' Removes the pending entry once the main tables are updated. A "0" here
                        ' also forces rollback.
                        strResult = objApprval.FnDeleteUnAuth(strUnqID, strMnuId, hdr, strOprBrID)
                        If strResult(0) = "0" Then   'Checking the whether the transaction has to treated as Unauth or not
                            strTxnFlg = "Y"
                        End If
                        If strResult(0) = "-1" AndAlso strTxnFlg <> "Y" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001" : strResult(0) = "0"
                        End If

                    ElseIf strResult(0) = "2" Then
                        strMsgID = "P014" : strResult(0) = "-1"  ' Already Modifed record
                    ElseIf strResult(0) = "3" Then
                        strMsgID = "P007"                        'Sending to edit grid            
                    ElseIf strResult(0) = "4" Then
                        strMsgID = "V040"                        'Send for Editing
                    ElseIf strResult(0) = "5" Then
                        strMsgID = "P008"                        'Send for verifying
                    Else
                        strMsgID = "E001"
                    End If
                    ' strMsgID is set on every branch above, so a message is always appended
                    ' before commit or rollback.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strMsgID, "Process", objTdll.FNReadResource(strMsgID, strLang, "MSG"), "")

                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Return strResult
                ' Rejection. FnReject clears the pending approval, then the main record is
                ' updated. A "0" from either step rolls both back.
                Case "R"
                    Var = strXml
                    Var = "<MAINTAG>" & Var & "</MAINTAG>"

                    objTxn.FuncBeginTransaction(strUnqID)
                    strResult = objApprval.FnReject(strUnqID, strMnuId, hdr, strOprBrID)

                    If strResult(0) = "0" Then   'Checking the whether the transaction has to treated as Unauth or not
                        strTxnFlg = "Y"
                    End If

                    'The record Deleted has to be marked as Rejected
                    strResult = objDal.FnREM_sUpdMultiDDDetails(strUnqID, Var, strOperation)
                    If strResult(0) = "0" Then   'Checking the whether the transaction has to treated as Unauth or not
                        strTxnFlg = "Y"
                    End If
                    ' On success, slot 0 stays "-1" from the update. On failure it is forced to
                    ' "0" with E001.
                    If strResult(0) = "-1" AndAlso strTxnFlg <> "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                        strResult(1) = StrErrMsg : strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        strResult(1) = StrErrMsg : strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg) : strResult(0) = "0"
                    End If

                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    Return strResult
            End Select

        Catch
            Throw
        Finally
            ' Closes the strUnqID connection on every exit, including rethrown exceptions.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Deletes the group: after FnChkApprv passes, its pending entries are removed and the main
    ''' record is updated. All of this happens in one transaction keyed by strUniqueID.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String
            Dim strLclRet(2) As String
            Dim strLocalRet(2) As String
            Dim strXml1, StrVar, data As String
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsDep)
            StrVar = strXml
            StrVar = "<MAINTAG>" & StrVar & "</MAINTAG>"

            '"|" -> Triggering delimiter
            data = dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt") + "|" + dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InsgrpID")

            strConn = objBConfg.GetCnStr

            objTxn.FuncCreateConnection(strUniqueID, strConn)

            objTxn.FuncBeginTransaction(strUniqueID)
            ' The flag is set right after the transaction begins, so any exception reaching Catch
            ' rolls it back.
            strTxnFlg = "Y"
            strResult = objApprval.FnChkApprv(strUniqueID, strMnuId)
            If strResult(0) = "-1" Then   'Checking the whether the transaction has to treated as Unauth or not

                ' Removes all pending entries stored under this menu and the date|group key.
                strLocalRet = objApprval.FnDelUnAuthRecs(strUniqueID, strMnuId, data, strLang)
                If strLocalRet(0) = "-1" Then
                    'Main DB will be updated.
                    strLocalRet = objDal.FnREM_sUpdMultiDDDetails(strUniqueID, StrVar, strOperation)
                    If strLocalRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTdll.FNReadResource("P002", strLang, "MSG"))
                        strLocalRet(1) = StrErrMsg
                    Else
                        ' On a failed update, the DAL's own message replaces StrErrMsg, and slot 0
                        ' is normalised to "0".
                        StrErrMsg = strLocalRet(1)
                        strLocalRet(0) = "0"
                    End If
                End If
            End If
            ' Commits only when all three steps returned "-1". If FnChkApprv did not return "-1",
            ' strLocalRet(0) is still Nothing, so the transaction rolls back.
            If strLocalRet(0) = "-1" Then
                objTxn.FuncCommitTransaction(strUniqueID)
                strLclRet(0) = "-1"
            Else
                objTxn.FuncRollbackTransaction(strUniqueID)
                strLclRet(0) = "0"
            End If
            ' Cleared after commit or rollback, so an exception while building the reply does not
            ' trigger a second rollback in Catch.
            strTxnFlg = ""
            strLocalRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            strLclRet(1) = strLocalRet(1)
            Return strLclRet
        Catch
            If strTxnFlg = "Y" Then
                objTxn.FuncRollbackTransaction(strUniqueID)
            End If
            Throw
        Finally
            objTxn.FuncCloseConnection(strUniqueID)
        End Try
    End Function

    ''' <summary>
    ''' Returns list items for a drop-down as XML. strPurpose selects the parameters, and the list
    ''' call runs under strUniqueID, built here as menu &amp; user &amp; date-time.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Avar As New Collection
            Dim BVar As New Collection
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strUserID = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUniqueID = strMnuId & strUserID & strLogDt

            Select Case strPurpose

                Case "BSOPR"  ' To Retrieve the Operator in the Customer Type Maintenance screen.

                    ' Values in BVar and parameter names in Avar are added in the same order and
                    ' pair by position: menu to @p_MnuID, branch to @p_BrID, and an empty operator
                    ' to @p_OprID.
                    BVar.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVMNUID"))
                    BVar.Add(objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRID"))
                    BVar.Add("")
                    Avar.Add("@p_MnuID")
                    Avar.Add("@p_BrID")
                    Avar.Add("@p_OprID")
                
                ' CY adds no parameters, so both collections reach the list call empty.
                Case "CY"
                    ' No Need to MetaData Change

            End Select
            objBnkSys.FuncInitComp()

            ' dsDep is replaced by the list result, which is what gets serialised and returned.
            dsDep = objBnkSys.FnRtnListItem(strUniqueID, strPurpose, BVar, Avar)
            Return objTdll.FnDSToXML(dsDep)
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Prefills the header for a blank screen from the session events. The business date goes into
    ''' both BusnDt and InstDate, along with the transacting branch and branch currency, and the
    ''' record status is cleared. Slot 0 is always "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim strResult(2) As String
            dsDep = New DataSet
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsDep, StrErrMsg, XMLSchema)
            strMnuId = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            objBnkSysGen.FnChngEntColValues(ColnEntVar, "EVRECSTATUS", "")
            dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("BusnDt") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("TransBrID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("CyID") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "EVBRCYID")
            dsDep.Tables("SAM_tMultiTransactions").Rows(0).Item("InstDate") = objBnkSysGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")


            strResult(0) = "-1"
            strResult(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsDep, StrErrMsg)
            Return strResult
        Catch Exp As Exception
            Throw
        End Try

    End Function

    Public Function FnCallFrmUIEvent(ByVal strXml As String, ByVal CtrlID As String, ByVal EventName As String, ByVal AllowOverride As Boolean) As String()
        'Purpose    : To handle the UI when particular control is fired.
    End Function

    Private Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        ' Parses strXML into a new DS and rebuilds strXML, which is ByRef, from it. It then loads
        ' the shared session fields that every public entry point relies on.
        Try

            ' A new DataSet each time ensures tables from an earlier call never mix with the
            ' current XML.
            DS = New DataSet
            dsHdrDet = New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)

            With objBnkSysGen
                strOprBrID = .FnRtnEntColValue(Coln, "evBrID")
                strUserID = .FnRtnEntColValue(Coln, "evUsrId")
                strOperation = .FnRtnEntColValue(Coln, "evOprtnTag")
                strMnuId = .FnRtnEntColValue(Coln, "evMnuId")
                strScrID = .FnRtnEntColValue(Coln, "evScrId")
                strLogDt = .FnRtnEntColValue(Coln, "evDateTime")
                'START- ADD THE BELOW CODE ON 02/07/2017
                strCyID = .FnRtnEntColValue(Coln, "evBrCyID")
                'END- ADD THE BELOW CODE ON 02/07/2017
                strBusnDt = .FnRtnEntColValue(Coln, "evBusnsDt")
                strLang = .FnRtnEntColValue(Coln, "evUsrBrwLang")
            End With

            strTName = DS.Tables("SAM_tMultiTransactions").TableName
            ' Menu, user and date-time joined without removing spaces, unlike strUnqID in
            ' FnAssgnEvToStr.
            strUniqueID = strMnuId & strUserID & strLogDt

            ' Requires a TBLCONTROLDEF table with at least one row; otherwise an exception is
            ' raised and rethrown.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

        Catch
            Throw
        End Try
    End Function
End Class
End Namespace
