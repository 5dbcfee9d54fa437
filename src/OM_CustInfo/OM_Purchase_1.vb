#Region "  Namespace  "
Imports System
Imports System.Data
Imports WELNONOFRW.FRW
Imports BL_CustInfo
Imports DAL_CustInfo
Imports WELNONO.CUS.DAL
Imports DAL_Reports
Imports TTDataAccess
Imports OM_Reports
Imports System.Single
Imports System.String
Imports System.Xml
Namespace OM_CustInfo
#End Region
    ''' <summary>
    ''' Server-side handler for the purchase screen. Each public entry point takes the screen's
    ''' request XML and parses it into ColnEntVar and dsRtn. It then runs data calls over a
    ''' connection kept under strUnqID and returns a String array: index 0 is a status and index 1
    ''' is the response XML built by FuncSetXMLString. All of this state lives in instance fields
    ''' that each entry point refills, so calls on one instance share and overwrite it.
    ''' </summary>
    Public Class OM_Purchase_1
        ''' <summary>
        ''' Supplies the connection string in FnAssgnEvToStr; FnDeleteFrmDB and FnSetDraft read it
        ''' through the separate objBConfg instance instead.
        ''' </summary>
        Dim objBbkConfig As New FRW.CBS_Config.CBS_Config
        Dim strUsrID, strLogDtTime As String
        ''' <summary>
        ''' Business-layer object; FnFetchFrmDB copies _ScrXmlSchema and _ScrXmlCaption onto it
        ''' before the V branch calls FnKeyvaldtn and FnChkExists.
        ''' </summary>
        Dim objBL As New BL_CustInfo.ClsBL_Purchase_1
        ''' <summary>
        ''' Draft store used by FnSetDraft (insert or update), by the G branch of FnFetchFrmDB
        ''' (read) and by the GC branch of FnSetToDB (delete), each keyed by the HDU_PK_ID value.
        ''' </summary>
        Dim objdraft As New TTDraft.DAL_Draft
        ''' <summary>
        ''' Purchase data-access object; its calls return a String array whose index 1 carries XML
        ''' that this class turns back into a DataSet with FnXMLToDS.
        ''' </summary>
        Dim objdal As New DAL_CustInfo.ClsDAL_Purchase_1
        Dim objdalcom As New CUS.DAL.clsDAL_CusComFunctions
        Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' objTDll, objTheDll and objTTDepr are separate StrManip instances used interchangeably
        ''' for FnDSToXML, FnXMLToDS and FNReadResource message lookups.
        ''' </summary>
        Dim objTDll As New TTDeveloper.StrManip
        Dim objTheDll As New TTDeveloper.StrManip
        Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Parses request XML into ColnEntVar plus a DataSet, appends coded messages to strerrmsg
        ''' and serializes the response with FuncSetXMLString.
        ''' </summary>
        Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Event-variable collections filled by each FuncGetXMLString call; every FnRtnEntColValue
        ''' lookup of an "ev" name reads from here, so a request must be parsed before those
        ''' lookups.
        ''' </summary>
        Dim ColnEntVar() As Collection
        ''' <summary>
        ''' Holds the connection and transaction registered under strUnqID; the methods that open a
        ''' connection close it in their Finally block under the same key.
        ''' </summary>
        Dim objtxn As New TTDataAccess.DAComCon
        Dim objsys As New DAL_WELNONO.clsWELNONO
        Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; its results come
        ''' back as XML with a Value column.
        ''' </summary>
        Dim objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' objuna and objUnAuth are two TTUnAuthorized instances; the A branch of FnSetToDB
        ''' declares a local objUnAuth that shadows the field.
        ''' </summary>
        Dim objuna As New FRW.TTUnAuthorized.TTUnAuthorized
        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
        Dim objadd As New DAL_Address
        Dim objUnAuth As New TTUnAuthorized.TTUnAuthorized
        Dim objBConfg As New CBS_Config.CBS_Config
        Dim objTTDepr As New TTDeveloper.StrManip
        ''' <summary>
        ''' dsRtn carries the screen data parsed from the request, and it is what the methods
        ''' serialize back into the response.
        ''' </summary>
        Dim dsRtn, dsBy As New DataSet
        ''' <summary>
        ''' ds is filled by FnAssgnEvToStr in several entry points; the V branch of FnFetchFrmDB
        ''' validates keys against it.
        ''' </summary>
        Dim ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj, dsAddRef As New DataSet
        Dim dsAdd, dsDesc, dssnew, dssupd, dsreturn As New DataSet
        Dim DRW, dradd As DataRow

        ''' <summary>
        ''' Each Dim x(2) array has three elements, indices 0 to 2; by the convention used here
        ''' index 0 holds a status code and index 1 an XML payload or message.
        ''' </summary>
        Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
        ''' <summary>
        ''' _ScrXmlSchema is passed to every FuncGetXMLString call and is set through the
        ''' ScrXmlSchema property.
        ''' </summary>
        Dim _ParentScrId, _ParentMnuId, _ScrXmlSchema, _ParentXML, strScrChangXML, _ScrXmlCaption, strCrtdBy, StrMnuId As String
        Dim strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strchecksum As String
        Dim StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang, strTblName As String
        ''' <summary>
        ''' strOPRTN holds the evOprtnTag value that picks the branch in FnSetToDB and FnFetchFrmDB;
        ''' strUnqID is the key under which objtxn tracks the connection.
        ''' </summary>
        Dim strOPRTN, strUnqID, Strpurpose, strScrMnVal, strMsgID, StrFldNm, StrtblNm As String
        Dim mode, strconn, strPrdId, StrDispFld, strSellerCode, StrName, StrAccountId As String
        Dim AccountID, StrGuranteePeriod, StrDateofinstall, StrGLHeadId, StrMsgParam As String
        Dim strscreenxml, StrOprBrId, strtxnflag, strScrID As String
        Dim tranmode1, tranmode2 As Boolean
        Dim strTxnFlg As String
        Dim StrSelChkLstItems() As String
        ''' <summary>
        ''' inti is read by FnAssignToDS as a row index and is not assigned in this class, so it
        ''' keeps the Integer default of 0.
        ''' </summary>
        Dim inti, IntVald As Integer
        Dim strScrMVal As String
        Dim stropbrid As String
#Region "  Function Generate Initialise And Return Xml "
        ''' <summary>
        ''' Parses the request twice. FnAssgnEvToStr fills the event fields and a DETAIL DataSet,
        ''' then a second parse fills dsRtn. dsRtn is echoed back as response XML with status "-1";
        ''' no database work is done.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsDetail As New DataSet
                Dim StrRetEnc(2) As String
                dsDetail.DataSetName = "DETAIL"
                ' Fills strconn, strUnqID and the other event fields as a side effect; later calls
                ' in the same request rely on them.
                FnAssgnEvToStr(strXml, ColnEntVar, dsDetail)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' "-1" is the success status in this class, the same value that makes the Finally
                ' block of FnSetToDB commit.
                StrRetEnc(0) = "-1"
                StrRetEnc(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRetEnc
            Catch
                Throw
            End Try
        End Function
#End Region
#Region "Function Get/Set the Parent Sreen ID"
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property
#End Region
#Region "Function Get/Set the Parent Sreen MenuID"
        ''' <summary>
        ''' FnSetToDB overwrites the backing field with evScrId on each call, so its MC branch sees
        ''' that value rather than one assigned through this property.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property
#End Region
#Region "Function Get/Set the Parent XML"
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
#End Region
#Region "  Function For Assigning  "
        ''' <summary>
        ''' Parses strXML into ColnEntVar and dsEv, copies the menu, user, date-time, language,
        ''' operation, branch and screen event values into fields, and derives strUnqID. Callers use
        ''' it only for these side effects.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEv As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEv, strerrmsg, _ScrXmlSchema)
                ' strconn is read here so the later FuncCreateConnection calls in the same request
                ' have a connection string.
                strconn = objBbkConfig.GetCnStr
                ' StrMnuId becomes the menu key for every unauthorized-record and draft call made
                ' later in the request.
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The key is user + menu + date-time with the spaces removed; for example "U1",
                ' "M5" and "12 30" give "U1M51230". FnDeleteFrmDB builds its own key without
                ' removing spaces.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = strUnqID.Replace(" ", "")
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
#Region "Function for Insertion and Modification in DataBase"
        ''' <summary>
        ''' Saves the purchase screen according to evOprtnTag. NC and GC create the record and its
        ''' unauthorized copy, MC modifies it, R and A run the approval data calls, and NF saves a
        ''' draft. One connection is opened under strUnqID. In Finally, StrCommitFld decides whether
        ''' the open transaction is committed or rolled back, and the connection is closed.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Dim StrUnRet(2) As String
                Dim dsLcl, dsAddLcl As New DataSet
                Dim dspri As New DataSet
                Dim dsdepridel As New DataSet
                Dim AssetId, AssetSubCategory, HardDiskCapacity, RamCapacity, Speed, SellerCode, AssetType As String
                Dim InvoiceNo, InvoiceDate, DateOfPurchase, DateOfInstall, Qty, PriceForQty, TotalPrice, GuranteePeriod, GuranteeExpDate As String
                Dim ServiceProvider, ProvForDepre, PolicyNo, DateOfInsurance, DateOfExpiry, InsuranceCompanyValue, InsuranceValue, PremiumPaid As String
                Dim ClosureMode, ClosureDate, OldAcctLink, SplRmk1, SplRmk2 As String
                Dim StrApprvdBy, StrApprvdDt As String
                Dim StrCommitLcl As String = "0"
                Dim StrApprv As String = "-1"
                Dim strscrxml, strLogDt, strScrAprvCaption, strXMLScr, strAuthStat, strPurposeDesc As String

                ' StrCommitFld starts at "-1" (commit); a failing step sets it to "0" so the
                ' Finally block rolls back.
                StrCommitFld = "-1"
                ' The first parse fills the event fields and ds; the second fills dsRtn, from
                ' which the screen values below are read.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' Each value comes from row 0 of the first table. A missing table, row or column,
                ' or a DBNull converted to String, throws and sends control to the Catch, which
                ' forces a rollback.
                StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
                ' strUsrID and strLogDt come through objBSyGen, another instance of the same
                ' generator class; strLogDt is the date the MC branch writes on unauthorized
                ' records.
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
                StrAccountId = dsRtn.Tables(0).Rows(0)("AccountID")
                ' AssetId, strPurposeDesc and StrDispFld are all taken from the AssetDesc column.
                AssetId = dsRtn.Tables(0).Rows(0)("AssetDesc")
                AssetSubCategory = dsRtn.Tables(0).Rows(0)("AssetSubCategory")
                HardDiskCapacity = dsRtn.Tables(0).Rows(0)("HardDiskCapacity")
                RamCapacity = dsRtn.Tables(0).Rows(0)("RamCapacity")
                Speed = dsRtn.Tables(0).Rows(0)("Speed")
                SellerCode = dsRtn.Tables(0).Rows(0)("SellerCode")
                AssetType = dsRtn.Tables(0).Rows(0)("AssetType")
                DateOfPurchase = dsRtn.Tables(0).Rows(0)("DateOfPurchase")
                InvoiceNo = dsRtn.Tables(0).Rows(0)("InvoiceNo")
                InvoiceDate = dsRtn.Tables(0).Rows(0)("InvoiceDate")
                DateOfInstall = dsRtn.Tables(0).Rows(0)("DateOfInstall")
                Qty = dsRtn.Tables(0).Rows(0)("Qty")
                PriceForQty = dsRtn.Tables(0).Rows(0)("PriceForQty")
                TotalPrice = dsRtn.Tables(0).Rows(0)("TotalPrice")
                ServiceProvider = dsRtn.Tables(0).Rows(0)("ServiceProvider")
                GuranteePeriod = dsRtn.Tables(0).Rows(0)("GuranteePeriod")
                GuranteeExpDate = dsRtn.Tables(0).Rows(0)("GuranteeExpDate")
                PolicyNo = dsRtn.Tables(0).Rows(0)("PolicyNo")
                DateOfInsurance = dsRtn.Tables(0).Rows(0)("DateOfInsurance")
                DateOfExpiry = dsRtn.Tables(0).Rows(0)("DateOfExpiry")
                InsuranceCompanyValue = dsRtn.Tables(0).Rows(0)("InsuranceCompanyValue")
                InsuranceValue = dsRtn.Tables(0).Rows(0)("InsuranceValue")
                PremiumPaid = dsRtn.Tables(0).Rows(0)("PremiumPaid")
                ProvForDepre = dsRtn.Tables(0).Rows(0)("ProvForDepre")
                ClosureMode = dsRtn.Tables(0).Rows(0)("ClosureMode")
                ClosureDate = dsRtn.Tables(0).Rows(0)("ClosureDate")
                OldAcctLink = dsRtn.Tables(0).Rows(0)("OldAcctLink")
                SplRmk1 = dsRtn.Tables(0).Rows(0)("SplRmk1")
                SplRmk2 = dsRtn.Tables(0).Rows(0)("SplRmk2")
                ' Replaces any ParentMnuId set by the caller; the MC branch uses this value to
                ' choose which menu's unauthorized record to write.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strPurposeDesc = dsRtn.Tables(0).Rows(0)("AssetDesc")
                ' HDU_PK_ID identifies the draft; the GC branch deletes the draft with it.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Record key for the unauthorized-record calls, built as BrId|PrdID|AccountID;
                ' branch "01", product "P2" and account "A9" give "01|P2|A9".
                strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") & "|" & dsRtn.Tables(0).Rows(0)("PrdID") & "|" & dsRtn.Tables(0).Rows(0)("AccountID")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables(0).Rows(0)("AssetDesc")

                '** connection created 
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' NC and GC begin a ReadCommitted transaction before the insert, so the Finally
                ' block can commit or roll back the work done under strUnqID.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    '** tran begining 
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                    strAuthStat = "Y"

                    ' A result other than "-1" marks the step as failed; on failure nothing else
                    ' changes, while on success strerrmsg takes the message XML in index 1.
                    strLclRet = objdal.FuncFAM_sConPurchase(strUnqID, StrBrId, strXml, strPrdId, StrAccountId, AssetId, AssetSubCategory, HardDiskCapacity, RamCapacity, Speed, SellerCode, AssetType, DateOfPurchase, InvoiceNo, InvoiceDate, DateOfInstall, Qty, PriceForQty, TotalPrice, GuranteePeriod, GuranteeExpDate, ServiceProvider, ProvForDepre, ClosureMode, ClosureDate, PolicyNo, DateOfInsurance, DateOfExpiry, InsuranceCompanyValue, InsuranceValue, PremiumPaid, OldAcctLink, SplRmk1, SplRmk2, AllowOverride, strlang, strXMLScr, strCrtdBy, strScrAprvCaption, strOPRTN)
                    If Not strLclRet(0) = "-1" Then
                        StrCommitFld = "0"
                    Else
                        StrCommitFld = "-1"
                        strerrmsg = strLclRet(1)
                    End If

                    ' After a successful insert, the screen XML is stored as an unauthorized
                    ' record and then updated with the same XML; either call failing sets
                    ' StrCommitFld to "0".
                    If StrCommitFld = "-1" Then
                        strScrChangXML = objTTDepr.FnDSToXML(dsRtn)
                        StrUnRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                        If StrUnRet(0) <> "-1" Then StrCommitFld = "0"
                    End If
                    strScrChangXML = objTDll.FnDSToXML(dsRtn)
                    StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                    If StrRet(0) <> "-1" Then StrCommitFld = "0"
                    '** To delete the draft when mode is 'GC'
                    If strOPRTN = "GC" Then
                        strLclRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P027", "validation", objTheDll.FNReadResource("P027", strlang, "MSG"), "")
                        End If
                    End If
                    ' When any step has failed but the last result still reads "-1", the status
                    ' becomes "0". strerrmsg is then replaced by E001 alone, because
                    ' FuncAppendMessage starts from an empty string here.
                    If StrCommitFld = "0" And strLclRet(0) = "-1" Then
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If

                ElseIf strOPRTN = "MC" Then
                    '** Mode Is Modify 
                    Dim strScrxml1 As String
                    ' Both strings hold the same serialized dsRtn; strscrxml is the one written
                    ' into the unauthorized records below.
                    strScrxml1 = objTDll.FnDSToXML(dsRtn)
                    strscrxml = objTDll.FnDSToXML(dsRtn)
                    ' With a parent menu set, this menu's unauthorized rows for the key are
                    ' deleted and the parent's record is fetched. On "0" the new XML is inserted
                    ' under the parent menu, falling back to this menu if that insert returns
                    ' "-1". Without a parent menu the XML goes straight under this menu.
                    If Not _ParentMnuId = "" Then
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDt, strscrxml)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDt, strscrxml)
                                If Not strLclRet(0) = "-1" Then
                                    StrApprv = "0"
                                End If
                            Else
                                StrApprv = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDt, strscrxml)
                            If Not strLclRet(0) = "-1" Then
                                StrApprv = "0"
                            End If
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDt, strscrxml)
                        If Not strLclRet(0) = "-1" Then
                            StrApprv = "0"
                        End If
                    End If
                    ' Runs after the unauthorized copy has been written, passing the screen values
                    ' read from dsRtn above.
                    strLclRet = objdal.FuncFAM_sMODUPDPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, AssetId, AssetSubCategory, HardDiskCapacity, RamCapacity, Speed, SellerCode, AssetType, InvoiceNo, InvoiceDate, DateOfPurchase, DateOfInstall, Qty, PriceForQty, TotalPrice, GuranteePeriod, GuranteeExpDate, ServiceProvider, PolicyNo, DateOfInsurance, DateOfExpiry, InsuranceCompanyValue, InsuranceValue, PremiumPaid, ProvForDepre, ClosureMode, ClosureDate, OldAcctLink, SplRmk1, SplRmk2, strXml, AllowOverride)

                    ' A "-1" from FuncFAM_sMODUPDPurchase leads to E001 and a rollback; any other
                    ' value adds P001 and commits.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    ' Returning here still runs the Finally block, which acts on StrCommitFld and
                    ' then closes the connection.
                    Return StrRet

                ElseIf strOPRTN = "R" Then
                    Dim strXmlAppApp As String
                    strXmlAppApp = objTDll.FnDSToXML(dsRtn)
                    ' R: FuncFAM_sPurchaseAPP1 returning "0" adds E001 and rolls back. Otherwise
                    ' the unauthorized rows for this menu and key are removed, P004 is added and
                    ' the work is committed.
                    strLclRet = objdal.FuncFAM_sPurchaseAPP1(strUnqID, strXml, StrBrId, strPrdId, StrAccountId, SellerCode, AssetType, InvoiceNo, DateOfPurchase, DateOfInstall, Qty, PriceForQty, TotalPrice, GuranteePeriod, GuranteeExpDate, ServiceProvider, ProvForDepre, ClosureMode, ClosureDate, SplRmk1, SplRmk2, AllowOverride, StrApprvdBy, StrApprvdDt, strOPRTN, "")
                    If strLclRet(0) = "0" Then
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "NF" Then
                    ' NF: FnSetDraft reads StrMnuId, strScrMnVal, StrBrId, strCrtdBy and
                    ' strCrtdDtTime set above, and it opens, ends and closes its own transaction
                    ' under the same strUnqID.
                    strLclRet = FnSetDraft(strXml)
                ElseIf strOPRTN = "A" Then
                    Dim strxml22 As String
                    strxml22 = objTDll.FnDSToXML(dsRtn)
                    Dim objUnAuth As New FRW.TTUnAuthorized.TTUnAuthorized
                    Dim dsAths As New DataSet
                    Dim objFrwDll As New TTDeveloper.StrManip
                    Dim strMsgVw As String
                    Dim StrRetAth() As String
                    ' A: FnApprove is called with the current user and date-time for this menu and
                    ' key, and the code it returns decides the path below.
                    StrRetAth = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)

                    If StrRetAth(0) = "1" Then '' If the Record is approved, it will update the data in Master Table.

                        ' The approval payload nests XML: the first cell of the outer DataSet's
                        ' first table holds the screen XML, so FnXMLToDS runs twice.
                        dsAths = objTDll.FnXMLToDS(objTDll.FnXMLToDS(StrRetAth(1), "").Tables(0).Rows(0)(0), "")
                        dsRtn = dsAths.Copy()
                        ' strXml is rebuilt from the stored record, so the approval call receives
                        ' the approved content rather than the request.
                        strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        ' The scalar arguments still hold the values read from the incoming
                        ' request before dsRtn was replaced.
                        strLclRet = objdal.FuncFAM_sPurchaseAPP(strUnqID, strXml, StrOprBrId, strPrdId, StrAccountId, SellerCode, AssetType, InvoiceNo, DateOfPurchase, DateOfInstall, Qty, PriceForQty, TotalPrice, GuranteePeriod, GuranteeExpDate, ServiceProvider, ProvForDepre, ClosureMode, ClosureDate, SplRmk1, SplRmk2, AllowOverride, StrApprvdBy, StrApprvdDt, strOPRTN, "")
                        ' "-1" from the approval call removes this menu's unauthorized rows for
                        ' the key, adds P003 and commits; any other value adds E001 and rolls
                        ' back.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                            objtxn.FuncCommitTransaction(strUnqID)
                        Else
                            StrRet(0) = "-1"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            objtxn.FuncRollbackTransaction(strUnqID)
                        End If
                    ElseIf StrRetAth(0) = "2" Then
                        ' Codes 2 to 5 each select a message id; code 5 also appends its message
                        ' to strerrmsg.
                        strMsgVw = "P014"
                    ElseIf StrRetAth(0) = "3" Then
                        strMsgVw = "P007"
                    ElseIf StrRetAth(0) = "4" Then
                        strMsgVw = "V040"
                    ElseIf StrRetAth(0) = "5" Then
                        strMsgVw = "P008"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgVw, "Process", objFrwDll.FNReadResource(strMsgVw, strlang, "MSG"), "")
                    End If

                End If
                ' NC, GC, NF and A fall through to here, where index 1 of the last result array is
                ' replaced by the response XML.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch ex As Exception
                ' Any exception sets the flag to "0", so the Finally block rolls back before the
                ' exception propagates.
                StrCommitFld = "0"
                Throw
            Finally
                ' Runs on every exit, including the early returns in MC and R, then closes the
                ' connection.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                '** close connection
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

        ''' <summary>
        ''' Runs the child-approval check for the account in ds and turns each returned error row
        ''' into a message. strLclRet is ByRef: when its status is "0" its message becomes
        ''' strerrmsg. For child errors, its index 0 and index 1 are overwritten with the child
        ''' status and the growing message XML.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Dim dsChild As DataSet
            Dim intRowCnt, intRow As Integer
            Dim strAcctId, strBusnsDt As String
            Dim strChildRet() As String
            Dim strMsgParam As String
            Try
                strChildRet = New String(2) {}
                ' evBusnsDt comes from ColnEntVar, so a request must have been parsed before this
                ' call.
                strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' The keys come from row 0 of TBLCONTROL (BrID) and of CUS_tShrAcctMst (PrdID,
                ' AcctID).
                StrBrId = ds.Tables("TBLCONTROL").Rows(0)("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
                strChildRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctId, strBusnsDt)
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                dsChild = New DataSet
                If strChildRet(0) = "0" Then
                    dsChild = objTDll.FnXMLToDS(strChildRet(1))
                    ' The upper bound is Count - 1, so an empty result table skips the loop.
                    intRowCnt = dsChild.Tables(0).Rows.Count - 1
                    For intRow = 0 To intRowCnt
                        strLclRet(0) = strChildRet(0)
                        ' Each row's ERRORNO selects the resource text, and its VALUE fills that
                        ' text's parameters before the message is appended under the same ERRORNO.
                        strerrmsg1 = objTDll.FNReadResource(dsChild.Tables(0).Rows(intRow)("ERRORNO"), strlang, "MSG")
                        strMsgParam = TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsChild.Tables(0).Rows(intRow)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChild.Tables(0).Rows(intRow)("ERRORNO"), "ERROR", strMsgParam, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

#Region "Function for viewing and Modifying the records"
        ''' <summary>
        ''' Loads data for the screen according to evOprtnTag. M and V read the saved record, N
        ''' assigns a new account number and price defaults, U reads an unauthorized record and G
        ''' reads a draft. The inner Try rethrows, and the outer Finally closes the connection on
        ''' every path.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Try
                    FnAssgnEvToStr(strXml, ColnEntVar, ds)
                    objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                    StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
                    strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
                    StrAccountId = dsRtn.Tables(0).Rows(0)("AccountID")
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    ' This key has four parts, BrId|SellerCode|PrdID|AccountID, unlike the
                    ' three-part key FnSetToDB builds; "01", "S4", "P2" and "A9" give
                    ' "01|S4|P2|A9".
                    strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") & "|" & dsRtn.Tables(0).Rows(0)("SellerCode") & "|" & dsRtn.Tables(0).Rows(0)("PrdID") & "|" & dsRtn.Tables(0).Rows(0)("AccountID")
                    strTblName = dsRtn.Tables(0).TableName
                    StrDispFld = dsRtn.Tables(0).Rows(0)("AssetDesc")

                    tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                    If strOPRTN = "M" Then

                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        ' The selection XML is parsed into dsAdd, and row 0 of its "table" table
                        ' is copied field by field into the screen row.
                        StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(StrRet(1))
                        If dsAdd.Tables(0).Rows(0)("AcctStat") = "L" Then
                        End If

                        dsRtn.Tables(0).Rows(0)("AssetDesc") = dsAdd.Tables("table").Rows(0)("AssetDesc")
                        dsRtn.Tables(0).Rows(0)("AssetSubCategory") = dsAdd.Tables("table").Rows(0)("AssetSubCategory")
                        dsRtn.Tables(0).Rows(0)("HardDiskCapacity") = dsAdd.Tables("table").Rows(0)("HardDiskCapacity")
                        dsRtn.Tables(0).Rows(0)("RamCapacity") = dsAdd.Tables("table").Rows(0)("RamCapacity")
                        dsRtn.Tables(0).Rows(0)("Speed") = dsAdd.Tables("table").Rows(0)("Speed")
                        dsRtn.Tables(0).Rows(0)("SellerCode") = dsAdd.Tables("table").Rows(0)("SellerCode")
                        dsRtn.Tables(0).Rows(0)("AssetType") = dsAdd.Tables("table").Rows(0)("AssetType")
                        dsRtn.Tables(0).Rows(0)("InvoiceNo") = dsAdd.Tables("table").Rows(0)("InvoiceNo")
                        dsRtn.Tables(0).Rows(0)("InvoiceDate") = dsAdd.Tables("table").Rows(0)("InvoiceDate")
                        dsRtn.Tables(0).Rows(0)("DateOfPurchase") = dsAdd.Tables("table").Rows(0)("DateOfPurchase")
                        dsRtn.Tables(0).Rows(0)("DateOfInstall") = dsAdd.Tables("table").Rows(0)("DateOfInstall")
                        dsRtn.Tables(0).Rows(0)("Qty") = dsAdd.Tables("table").Rows(0)("Qty")
                        dsRtn.Tables(0).Rows(0)("PriceForQty") = dsAdd.Tables("table").Rows(0)("PriceForQty")
                        dsRtn.Tables(0).Rows(0)("TotalPrice") = dsAdd.Tables("table").Rows(0)("TotalPrice")
                        dsRtn.Tables(0).Rows(0)("GuranteePeriod") = dsAdd.Tables("table").Rows(0)("GuranteePeriod")
                        dsRtn.Tables(0).Rows(0)("GuranteeExpDate") = dsAdd.Tables("table").Rows(0)("GuranteeExpDate")
                        dsRtn.Tables(0).Rows(0)("ServiceProvider") = dsAdd.Tables("table").Rows(0)("ServiceProvider")
                        dsRtn.Tables(0).Rows(0)("ProvForDepre") = dsAdd.Tables("table").Rows(0)("ProvForDepre")
                        dsRtn.Tables(0).Rows(0)("PolicyNo") = dsAdd.Tables("table").Rows(0)("PolicyNo")
                        dsRtn.Tables(0).Rows(0)("DateOfInsurance") = dsAdd.Tables("table").Rows(0)("DateOfInsurance")
                        dsRtn.Tables(0).Rows(0)("DateOfExpiry") = dsAdd.Tables("table").Rows(0)("DateOfExpiry")
                        ' Source and screen names differ here: InsuCompaValue fills
                        ' InsuranceCompanyValue, and further down AddAcct fills OldAcctLink.
                        dsRtn.Tables(0).Rows(0)("InsuranceCompanyValue") = dsAdd.Tables("table").Rows(0)("InsuCompaValue")
                        dsRtn.Tables(0).Rows(0)("InsuranceValue") = dsAdd.Tables("table").Rows(0)("InsuranceValue")
                        dsRtn.Tables(0).Rows(0)("PremiumPaid") = dsAdd.Tables("table").Rows(0)("PremiumPaid")
                        dsRtn.Tables(0).Rows(0)("ClosureMode") = dsAdd.Tables("table").Rows(0)("ClosureMode")
                        dsRtn.Tables(0).Rows(0)("ClosureDate") = dsAdd.Tables("table").Rows(0)("ClosureDate")
                        dsRtn.Tables(0).Rows(0)("OldAcctLink") = dsAdd.Tables("table").Rows(0)("AddAcct")
                        dsRtn.Tables(0).Rows(0)("SplRmk1") = dsAdd.Tables("table").Rows(0)("SplRmk1")
                        dsRtn.Tables(0).Rows(0)("SplRmk2") = dsAdd.Tables("table").Rows(0)("SplRmk2")
                        StrRet(0) = "-1"


                    ElseIf strOPRTN = "N" Then
                        ' N: the account number is the next sequence value for purpose PrdID at
                        ' branch StrBrId, written into the screen row.
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
                        dsRtn.Tables(0).Rows(0)("AccountID") = FnGetAutoNum(strUnqID, strPrdId, StrBrId)
                        ' FnPrice receives StrAccountId as read from the request, not the number
                        ' just written into the row; its PriceForQty and DateOfPurchase prefill
                        ' the screen.
                        StrRet = objdal.FnPrice(strUnqID, StrBrId, strPrdId, StrAccountId)
                        Dim DsTemp1 As New DataSet
                        DsTemp1 = objTDll.FnXMLToDS(StrRet(1))
                        dsRtn.Tables(0).Rows(0)("PriceForQty") = DsTemp1.Tables("table").Rows(0)("PriceForQty")
                        dsRtn.Tables(0).Rows(0)("DateOfPurchase") = DsTemp1.Tables("table").Rows(0)("DateOfPurchase")
                        StrRet(0) = "-1"

                    ElseIf strOPRTN = "U" Then
                        ' U: the unauthorized record is fetched by HDU_PK_ID. On "-1" its XML is
                        ' unwrapped twice, like the approval payload, and replaces dsRtn;
                        ' otherwise V017 is added with status "0".
                        Dim strpkvalue As String
                        Dim StrVal() As String
                        strpkvalue = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                        StrVal = objUnAuth.FnGETUnAuth(strUnqID, strpkvalue)
                        If StrVal(0) = "-1" Then
                            dsRtn = objTTDepr.FnXMLToDS(StrVal(1))
                            dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0))
                            StrRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                            StrRet(0) = "0"
                        End If

                    ElseIf strOPRTN = "G" Then
                        ' G: the draft is unwrapped the same way and HDU_PK_ID is put back, so a
                        ' later FnSetDraft sees a non-empty id and updates that draft instead of
                        ' inserting a new one.
                        Dim dsTemp1, dsTemp2 As New DataSet
                        Dim StrRet1() As String

                        StrRet1 = objdraft.FnGetDraft(strUnqID, strPKID)
                        dsTemp1 = objTheDll.FnXMLToDS(StrRet1(1))
                        dsTemp2 = objTheDll.FnXMLToDS(dsTemp1.Tables(0).Rows(0)(0))
                        dsTemp2.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsTemp2, strerrmsg)
                        ' The Integer -1 becomes the String "-1" on assignment.
                        StrRet(0) = -1
                        ' Returns before evTaskName is changed further down.
                        Return StrRet
                    ElseIf strOPRTN = "V" Then

                        ' V: key validation runs first on ds, parsed from the same request; a "0"
                        ' result is returned as it is.
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                        If Ret(0) = "0" Then
                            StrRet(0) = Ret(0)
                            StrRet(1) = Ret(1)
                            Return StrRet
                        ElseIf Ret(0) = "-1" Then
                            ' FnChkExists returning "0" ends the call with status "1" and its
                            ' message XML.
                            strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                            If strLclRet(0) = "0" Then
                                StrRet(1) = strLclRet(1)
                                StrRet(0) = "1"
                                Return StrRet
                            End If
                            StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                            DsSel = New DataSet
                            DsSel = objTDll.FnXMLToDS(StrRet(1))
                            ' An AcctStat of "O" stops the view with status "0" and a P020 message
                            ' written inline rather than read from resources.
                            If DsSel.Tables(0).Rows(0)("AcctStat") = "O" Then

                                StrRet(0) = "0"
                                strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UNApproved records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"
                                objtxn.FuncCommitTransaction(strUnqID)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                                Return StrRet
                            End If

                            ' The view copies into the TBLCONTROL table by name, where the M
                            ' branch wrote into table 0 by index; the same two column renames
                            ' apply.
                            dsRtn.Tables("TBLCONTROL").Rows(0)("AssetDesc") = DsSel.Tables(0).Rows(0)("AssetDesc")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("AssetSubCategory") = DsSel.Tables(0).Rows(0)("AssetSubCategory")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("HardDiskCapacity") = DsSel.Tables(0).Rows(0)("HardDiskCapacity")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("RamCapacity") = DsSel.Tables(0).Rows(0)("RamCapacity")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("Speed") = DsSel.Tables(0).Rows(0)("Speed")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("SellerCode") = DsSel.Tables(0).Rows(0)("SellerCode")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("AssetType") = DsSel.Tables(0).Rows(0)("AssetType")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("InvoiceNo") = DsSel.Tables(0).Rows(0)("InvoiceNo")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("InvoiceDate") = DsSel.Tables(0).Rows(0)("InvoiceDate")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfPurchase") = DsSel.Tables(0).Rows(0)("DateOfPurchase")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInstall") = DsSel.Tables(0).Rows(0)("DateOfInstall")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("Qty") = DsSel.Tables(0).Rows(0)("Qty")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("PriceForQty") = DsSel.Tables(0).Rows(0)("PriceForQty")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("TotalPrice") = DsSel.Tables(0).Rows(0)("TotalPrice")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteePeriod") = DsSel.Tables(0).Rows(0)("GuranteePeriod")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteeExpDate") = DsSel.Tables(0).Rows(0)("GuranteeExpDate")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ServiceProvider") = DsSel.Tables(0).Rows(0)("ServiceProvider")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ProvForDepre") = DsSel.Tables(0).Rows(0)("ProvForDepre")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("PolicyNo") = DsSel.Tables(0).Rows(0)("PolicyNo")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInsurance") = DsSel.Tables(0).Rows(0)("DateOfInsurance")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfExpiry") = DsSel.Tables(0).Rows(0)("DateOfExpiry")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("InsuranceCompanyValue") = DsSel.Tables(0).Rows(0)("InsuCompaValue")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("InsuranceValue") = DsSel.Tables(0).Rows(0)("InsuranceValue")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("PremiumPaid") = DsSel.Tables(0).Rows(0)("PremiumPaid")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ClosureMode") = DsSel.Tables(0).Rows(0)("ClosureMode")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ClosureDate") = DsSel.Tables(0).Rows(0)("ClosureDate")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("OldAcctLink") = DsSel.Tables(0).Rows(0)("AddAcct")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("SplRmk1") = DsSel.Tables(0).Rows(0)("SplRmk1")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("SplRmk2") = DsSel.Tables(0).Rows(0)("SplRmk2")

                            StrRet(0) = "-1"
                        Else
                            ' A validation result other than "0" or "-1" adds P019 with status
                            ' "0".
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        End If
                    End If

                    ' Sets evTaskName to ChkLstBoxLoad in ColnEntVar so the response carries it;
                    ' branches that returned earlier skip this.
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                Catch ex As Exception
                    Throw
                End Try
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "Function for Deleting the Information from the DataBase"
        ''' <summary>
        ''' Deletes the purchase record unless it is approved. The event values are read straight
        ''' from ColnEntVar instead of going through FnAssgnEvToStr, so strUnqID here keeps any
        ''' spaces in evDateTime.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim IsdateLess As Boolean
                Dim strLogDt As String
                Dim StrRet(2) As String
                Dim strScrMvalue As String
                Dim strTblNm As String

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' StrOprBrId comes from evBrID and StrBrId from evBrId; StrBrId is replaced by the
                ' row's BrId before the data calls.
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr

                ' Three-part key BrId|PrdID|AccountID, the same shape FnSetToDB uses, so the
                ' unauthorized rows written there are the ones removed after a delete.
                strScrMvalue = dsRtn.Tables(0).Rows(0)("BrId") & "|" & dsRtn.Tables(0).Rows(0)("PrdID") & "|" & dsRtn.Tables(0).Rows(0)("AccountID")

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)


                strTblNm = "INT_tAcctMst"
                StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
                strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
                StrAccountId = dsRtn.Tables(0).Rows(0)("AccountID")

                ' The record is read again so its Approve flag can be checked before anything is
                ' removed.
                StrRet = objdal.FuncFAM_sSELPurchase1(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                DsSel = New DataSet
                DsSel = objTDll.FnXMLToDS(StrRet(1))
                ' An Approve value of "Y" blocks the delete, returning status "0" and a P020
                ' message written inline.
                If DsSel.Tables(0).Rows(0)("Approve") = "Y" Then
                    StrRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If

                ' "-1" from FnDeleteVendor adds E001 and rolls back. Any other value removes the
                ' unauthorized rows for the key, adds P002 and commits.
                strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, strPrdId, StrAccountId)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMvalue, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch Ex As Exception
                Throw

            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

        ''' <summary>
        ''' Looks up description values for StrBrId and strSellerCode; on "-1" it copies BrName and
        ''' SellerCode from the first result row into DBrID and DSellerCode.
        ''' </summary>
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            Try
                Dim dsTemp As New DataSet
                Dim StrRtVrfy(2) As String
                StrRtVrfy = objdal.FnGetDesc(strUnqID, StrBrId, strSellerCode)
                If StrRtVrfy(0) = "-1" Then
                    dsTemp = objTheDll.FnXMLToDS(StrRtVrfy(1))
                    ' The two columns are added together when DBrID is absent, so DSellerCode is
                    ' assumed to exist whenever DBrID does.
                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If
                    ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dsTemp.Tables(0).Rows(0)("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dsTemp.Tables(0).Rows(0)("SellerCode")

                End If


            Catch ex As Exception
                Throw
            End Try
        End Function
        '*	fn rtntype : string
        '*	method name : fnRtnListItem
        '*	arguments : ByVal strPurpose As String, ByVal strxml As String
        '*	Purpose : Function returns DropDown List Items
        '*	Created  : 20061108


        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            ' Returns list items as XML for strPurpose; for "LCharge" the product id is passed as
            ' the @P_PrdID parameter. The connection is opened under strUnqID and closed in
            ' Finally.
            Try

                Dim Colvalues As New Collection
                Dim ColNames As New Collection
                Dim dsaccids As New DataSet

                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then
                    ' If the column is missing, strPrdId keeps whatever value an earlier call left
                    ' in the field; no rows or a DBNull product gives "Manual".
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
                    ' Colvalues receives the parameter name and ColNames its value, at matching
                    ' positions; for other purposes both collections stay empty.
                    Colvalues.Add("@P_PrdID")
                    ColNames.Add(strPrdId)
                End If
                ' The list helper is initialized before each query, then the returned DataSet is
                ' serialized to XML as the result.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColNames, Colvalues)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)
                Return FnRtnListItem
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function


#Region " EventHandlers of UX Pattern"
        ''BEGIN
        ''' The following functions are supposed to be overridden to call the 
        ''' event function for the control whose name is passed in parameter(ctrlname) 
        ''' with specified Eventname
        ''' The function could be called either with or with concatination
        ''' of "_UIEvnt" to the event name 
        '''  Case "Event Name"    : Return FnOnEvent_UIEvnt(xmlstr)   
        '''  Case "Returned Event Name"    : Return FnRtnEvent(xmlstr)   
        ''' </summary>
        ''' <param name="xmlstr"></param>
        ''' <param name="ctrlname"></param>
        ''' <param name="Eventname"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            ' Does not use ctrlname or Eventname. It reads DateOfInstall, Brid, Prdid and
            ' AccountID from TBLCONTROL, calls Fndepre and writes the returned DEPRE into dsRtn.
            ' The data-call result array is returned as it is, so the updated dsRtn is not
            ' serialized into it.
            Try

                Dim strres() As String
                Dim dsdepr As New DataSet
                Dim strBrn, strPrd, strAcct As String
                strres = New String(2) {}
                Dim dsr As DataSet
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                Dim strdate As String
                strdate = dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInstall")
                strBrn = dsRtn.Tables("TBLCONTROL").Rows(0)("Brid")
                strPrd = dsRtn.Tables("TBLCONTROL").Rows(0)("Prdid")
                strAcct = dsRtn.Tables("TBLCONTROL").Rows(0)("AccountID")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                strLclRet = objdal.Fndepre(strUnqID, strBrn, strPrd, strAcct, strdate)
                ' Index 1 of the result must be XML whose first table has a row with a DEPRE
                ' column, or the next line throws.
                dsr = objTDll.FnXMLToDS(strLclRet(1))
                dsRtn.Tables("TBLCONTROL").Rows(0)("DEPRE") = dsr.Tables(0).Rows(0)("DEPRE")

                Return strLclRet

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region
#Region "Function To Set the Entity as Enable and Visble "
        ''' <summary>
        ''' Task Group for Displaying Type of Account at Account Information Entity
        ''' </summary>
        ''' <param name="ds"></param>
        ''' <param name="strmode"></param>
        ''' <param name="strCons"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            ' Writes control states into TBLOMTASK through FnTaskGroup; each call passes
            ' IsNewDataRow as True and so adds a row. The flags are given in the order enable,
            ' visible, read-only, row-hide, clear.
            Try
                Dim blnAcctCy As Boolean = False
                ' "U" and "H" both become ReadOnly; "AM" adds rows for TXTConstCode and TXTPrdID
                ' and leaves the mode editable.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                ElseIf strmode = "H" Then
                    strmode = "ReadOnly"
                ElseIf strmode = "AM" Then
                    FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
                End If

                ' Four patterns result. Editable with strCons "I" enables and shows; editable
                ' otherwise hides the rows; read-only with "I" shows the controls read-only;
                ' read-only otherwise sets read-only and hides the rows.
                If Not strmode = "ReadOnly" Then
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
#End Region
#Region "Function To Set the Entity as Enable and Visble "
        ''' <summary>
        ''' Rebuilds TBLOMTASK and then adds member-detail control states chosen by strCusType and
        ''' strmode.
        ''' </summary>
        Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim blnAcctCy As Boolean = False
                Dim dr As DataRow
                Dim dcmenutable As DataColumnCollection
                ' DataTableCollection.Remove throws when the table is absent, so ds must arrive
                ' with a TBLOMTASK table; the fresh table drops any earlier rows.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' A blank first row is added before the columns. FnTaskGroup with IsNewDataRow
                ' starts at Count, so with one row the first call writes row 1 and row 0 stays
                ' empty.
                dr = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(dr)

                dcmenutable = ds.Tables("TBLOMTASK").Columns
                With dcmenutable
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With
                Dim strMem As String
                strMem = ""
                ' "Mem" shows member details and "NonMem" hides them; any other value adds no
                ' rows.
                If strCusType = "Mem" Then
                    strMem = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strMem = "HideMemDet"
                Else
                    strMem = ""
                End If

                If strmode = "U" Then
                    strmode = "ReadOnly"
                ElseIf strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strMem = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                        ' Read from row 0 of CUS_tShrAcctMst; "Yes" shows the landing and leaving
                        ' fields, and any other value row-hides them.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                Else
                    If strMem = "HideMemDet" Then
                        ' NonMem row-hides each member field listed, with the enabled flag set to
                        ' "y".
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
                End If
            Catch ex As Exception
                Throw

            End Try
        End Function
#End Region
#Region "Function Get/Set the Screen XML Schema"
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
#End Region
#Region "Function Get/Set the Screen XML Caption"
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property
#End Region

#Region " Generation of Seq No "
        ''' <summary>
        ''' 'Generates the sequence no for the bank
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' 
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            ' If the purpose has no current value, the sequence is initialized and read with
            ' strPrefx and strSuffx. Otherwise the next value is read with strlocation as the
            ' third argument. Either way, the Value in the first row of the result XML is
            ' returned.
            Try
                Dim strOutval As String
                Dim strInput As String
                With objseq
                    strOutval = .GetCurrentValue(strUnqID, Purpose)
                    If strOutval = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, , , , "", 0)
                        strInput = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                        Return objTDll.FnXMLToDS(strInput).Tables(0).Rows(0)("Value")
                    End If

                    strInput = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strInput).Tables(0).Rows(0)("Value")
                End With
            Catch
                Throw
            End Try
        End Function


#End Region
#Region "Sets Grid state and corresponding focus"

        Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            ' Writes one control-state row in TBLOMTASK. Without IsNewDataRow it overwrites the
            ' last row, which throws on an empty table because the index is -1; with it, a row is
            ' appended when needed.
            Try
                Dim IntRowNo As Integer
                Dim DR As DataRow
                ' With 3 rows, IntRowNo is 2; IsNewDataRow makes it 3, and because Count 3 <= 3
                ' the row written below is added.
                IntRowNo = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    IntRowNo = IntRowNo + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= IntRowNo Then
                        DR = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(DR)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("CTLID") = CtlID
                ' An omitted Char flag is Nothing (character code 0) and is written as "". For
                ' example, FnTaskGroup(ds, "X", "y", "n") stores ENABLE "y", VISIBLE "n" and empty
                ' strings elsewhere.
                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("ENABLE") = ""
                End If
                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("VISIBLE") = ""
                End If
                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("READONLY") = ""
                End If
                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("ROWHIDE") = ""
                End If
                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("CLEARCTL") = ""
                End If
                ' An empty FocusToCtlID compares equal to Nothing in VB, so it also stores "".
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(IntRowNo)("FOCUSTOCTRL") = ""
                End If
            Catch Ex As Exception
                Throw

            End Try
        End Function
#End Region
#Region "Function For save Draft"
        Private Function FnSetDraft(ByVal strXml As String) As String()
            ' Saves the screen as a draft in its own transaction: parse into dsRtn, open and begin
            ' under strUnqID, insert or update, then commit or roll back. strTxnFlg tracks whether
            ' the transaction is still open, so the Catch rolls back only then.
            Try
                Dim StrRet(2) As String
                Dim SrvDt As String
                Dim strDrftVal As String
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                strTxnFlg = "Y"
                With objdraft
                    ' An empty HDU_PK_ID means no draft exists yet, and a new one is inserted
                    ' under StrMnuId and strScrMnVal; otherwise the draft with that id is updated.
                    If dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                        StrRet = .FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrBrId, "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                    Else
                        StrRet = .FnUpdateDraft(strUnqID, dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                    End If
                End With
                ' "0" rolls back with P026; any other value commits with P005.
                If StrRet(0) = "0" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "Process", objTDll.FNReadResource("P026", strlang, "MSG"), "")
                Else
                    objtxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "Process", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                If strTxnFlg = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw

            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region " Auto Num Genenrtn "

        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            ' Takes the next sequence value for strPurpose at strBrID and passes it to
            ' SetNextValue. If that call reports Changed other than "0", its Value is returned
            ' instead. An empty result returns Nothing.
            Try
                Dim strSetval As String
                Dim OutAccno, strIEValue As String
                Dim dsacno As New DataSet
                Dim dsSetAc As New DataSet
                '******* counter is set up in the sequence table
                With objseq
                    dsacno = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsacno.Tables.Count > 0 Then
                        If dsacno.Tables(0).Rows.Count > 0 Then
                            OutAccno = dsacno.Tables(0).Rows(0)("Value")
                            dsSetAc = objTDll.FnXMLToDS(.SetNextValue(strUnqID, OutAccno, strPurpose, "", strBrID))
                            If Not dsSetAc.Tables(0).Rows(0)("Changed") = "0" Then
                                OutAccno = dsSetAc.Tables(0).Rows(0)("Value")
                            End If
                            Return OutAccno
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrId As String)
            ' Reads the next sequence value for strPurpose at strBrId without calling
            ' SetNextValue. An empty first table returns Nothing, and a response with no tables
            ' throws.
            Try
                Dim OutAccno As String
                Dim dsacno As New DataSet
                Dim dsSetAc As New DataSet
                With objseq
                    dsacno = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrId))
                    If dsacno.Tables(0).Rows.Count > 0 Then
                        OutAccno = dsacno.Tables(0).Rows(0)("Value")
                        Return OutAccno
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

#End Region
#Region "Un Authorise Operations"
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            ' Parses strAddsXml, stamps audit and approval columns on its ITEMDET table according
            ' to Oprtn, and returns the table in attribute format.
            Try

                Dim TempDSet As New DataSet
                Dim IntRowNum As Integer
                Dim strAuthStat As String
                Dim dt As New DataTable
                Dim StrtaadresRet(2) As String
                TempDSet = objTDll.FnXMLToDS(strAddsXml)
                ' For NC and GC, FnChkApprv returning "0" marks the row auto-approved; any other
                ' value leaves it pending with SENDTOEDIT "Y".
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    '*** for updating 'Additional information at the time when mode is New  
                    StrtaadresRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If StrtaadresRet(0) = "0" Then
                        FnAssignToDS(TempDSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(TempDSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(TempDSet, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(TempDSet, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(TempDSet, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(TempDSet, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(TempDSet, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(TempDSet, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(TempDSet, "REJECT", "", "ITEMDET")
                        FnAssignToDS(TempDSet, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(TempDSet, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(TempDSet, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(TempDSet, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    '*** for modification of 'Additional information at the time when mode is Modify
                    FnAssignToDS(TempDSet, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(TempDSet, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    '*** for updating 'Additional information at the time of approval
                    StrtaadresRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    ' For A the approval flags are set either way; a "0" result also records
                    ' "Auto" as approver along with the date.
                    If StrtaadresRet(0) = "0" Then
                        FnAssignToDS(TempDSet, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(TempDSet, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(TempDSet, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(TempDSet, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(TempDSet, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(TempDSet, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(TempDSet, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(TempDSet, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(TempDSet, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(TempDSet, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(TempDSet, "SUBID", SubID, "ITEMDET")
                End If
                ' CRTDBY and CRTDDT are stamped for any Oprtn, including values not handled above.
                FnAssignToDS(TempDSet, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(TempDSet, "CRTDDT", AccessdDt, "ITEMDET")
                Return objTDll.FnXMLInAttrFrmt(TempDSet)

            Catch
                Throw
            End Try
        End Function
#End Region
#Region "General Functions"
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            ' TblNumber is used as a table name, so callers pass a name such as "ITEMDET". A new
            ' column gets ItmVal in every row, while an existing column gets it in row inti only.
            ' An empty ItmVal leaves cells untouched.
            Try
                Dim IntColNum As Integer
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For IntColNum = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(IntColNum)(ItmName) = ItmVal.ToString()
                        End If
                    Next
                Else
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString()
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            ' Columns.Add throws DuplicateNameException if ItmName already exists, and row 0 must
            ' exist for the write.
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString()
            Catch ex As Exception
                Throw
            End Try
        End Function
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            ' Works like FnAssignToDS, except that an existing column is also written in every
            ' row; the column is found by comparing each name exactly.
            Dim IntColNum As Integer
            Dim boolcolmn As Boolean = False
            Try
                For IntColNum = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(IntColNum).ColumnName = strItmName Then
                        boolcolmn = True
                        Exit For
                    End If
                Next
                If Not boolcolmn Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If
                For IntColNum = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(IntColNum)(strItmName) = strItmVal.ToString()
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
