Option Explicit On 
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_CustInfo.OM_Members
Imports WELNONO.BL_CustInfo.OM_Members
Imports WELNONO.OM_Reports
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper

Namespace OM_CustInfo
    Public Class OM_Purchase


#Region "Var Declaration"


        ''' <summary>
        ''' Supplies the database connection string that FnAssgnEvToStr stores in strconn.
        ''' FnDeleteFrmDB and FnSetDraft read their connection strings from objBConfg instead.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config
        Dim strUsrID As String
        Dim strLogDtTime As String
        ''' <summary>
        ''' Business-layer helper. FnFetchFrmDB copies this class's schema and caption into it
        ''' before the V branch calls its key validation and existence check.
        ''' </summary>
        Dim objBL As New BL_CustInfo.ClsBL_Purchase
        ''' <summary>
        ''' Draft store. FnSetDraft inserts or updates drafts, the G branch of FnFetchFrmDB loads
        ''' one, and the GC branch of FnSetToDB deletes the draft whose key is in strPKID.
        ''' </summary>
        Dim objdraft As New DAL_Draft
        ''' <summary>
        ''' Data-access object for purchase records. The insert, modify, approve, reject, select and
        ''' delete calls of this class for the asset row go through it.
        ''' </summary>
        Dim objdal As New DAL_CustInfo.clsDAL_Purchase
        Dim objdalcom As New CUS.DAL.clsDAL_CusComFunctions
        Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
        Dim objTDll As New StrManip
        Dim objTheDll As New StrManip
        Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New clsXMLMessage
        ''' <summary>
        ''' Connection and transaction manager keyed by a string. Every create, begin, commit,
        ''' rollback and close call in this class passes strUnqID, so those calls within one request
        ''' must see the same strUnqID value.
        ''' </summary>
        Dim objtxn As New DAComCon
        Dim objsys As New DAL_WELNONO.clsWELNONO
        Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
        ''' <summary>
        ''' Sequence generator shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Their results
        ''' come back as XML whose first table's first row holds a Value column.
        ''' </summary>
        Dim objseq As New DAComCon_SeqCreator
        ''' <summary>
        ''' Unauthorised-record store used for insert, update, delete and approval calls. objUnAuth
        ''' below is a second instance of the same type, used by other branches.
        ''' </summary>
        Dim objuna As New TTUnAuthorized
        Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
        Dim objadd As New DAL_Address
        Dim objUnAuth As New TTUnAuthorized
        Dim objBConfg As New CBS_Config
        Dim objTTDepr As New StrManip

        ''' <summary>
        ''' Request context parsed from the incoming XML by FuncGetXMLString. FnRtnEntColValue reads
        ''' ev* entries from it, and FuncSetXMLString writes it back into each response, so a value
        ''' changed here (as evTaskName in FnFetchFrmDB) travels back to the caller.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        ''' <summary>
        ''' Holds serialised dsRtn XML that FnSetToDB passes to the unauthorised queue.
        ''' </summary>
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
        ''' Commit flag for FnSetToDB. Its Finally commits when this holds "-1" and rolls back on
        ''' any other value.
        ''' </summary>
        Private StrCommitFld As String
        Private stradd As String
        Private strCrtdDtTime As String
        Private strerrmsg As String
        Private strlang As String
        Private strTblName As String
        ''' <summary>
        ''' Operation tag read from evOprtnTag. FnSetToDB and FnFetchFrmDB branch on it.
        ''' </summary>
        Private strOPRTN As String
        ''' <summary>
        ''' Key for the connection and transaction in objtxn. FnAssgnEvToStr and FnDeleteFrmDB build
        ''' it from user, menu and date-time.
        ''' </summary>
        Private strUnqID As String
        Private Strpurpose As String
        ''' <summary>
        ''' Record key passed to the unauthorised queue and the draft store, built from
        ''' pipe-separated column values of the screen's first row.
        ''' </summary>
        Private strScrMnVal As String
        Private strMsgID As String
        Private StrFldNm As String
        Private StrtblNm As String
        Private mode As String
        Private strconn As String
        Private strPrdId As String
        Private StrDispFld As String
        Private strSellerCode As String
        Private StrName As String
        Private StrAccountId As String
        Private AccountID As String
        Private StrGuranteePeriod As String
        Private StrDateofinstall As String
        Private StrGLHeadId As String
        Private StrMsgParam As String
        Private strscreenxml As String
        Private StrOprBrId As String
        Private strtxnflag As String
        Private strScrID As String
        Private tranmode1 As Boolean
        Private tranmode2 As Boolean
        Private strTxnFlg As String

        ''' <summary>
        ''' Working copy of the screen data. Public methods reparse it from the request and return
        ''' it serialised, so its contents serve one call at a time.
        ''' </summary>
        Private dsRtn As New DataSet
        Private dsBy As New DataSet
        Private ds As New DataSet
        Private DsSel As New DataSet
        Private dss As New DataSet
        Private dsdraft As New DataSet
        Private dsChrgTmp As New DataSet
        Private dsnew As New DataSet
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
        ''' The result arrays here are fields with slots 0 to 2: slot 0 carries the status and slot
        ''' 1 the response XML. A slot not written by the current call keeps what an earlier call
        ''' left in it.
        ''' </summary>
        Private StrRet(2) As String
        Private StrUnRet(2) As String
        Private StrAddRet(2) As String
        Private StrRetLcl(2) As String
        Private strChargeID(2) As String
        Private Ret(2) As String
        Private RetDesc(2) As String
        Private strLclRet(2) As String
        Private strAppRet(2) As String
        Private StrSelChkLstItems() As String
        ''' <summary>
        ''' Row index that FnAssignToDS uses when the column already exists. Nothing in this class
        ''' assigns it, so it holds the Int32 default of 0.
        ''' </summary>
        Private inti As Int32
        Private IntVald As Int32
        Private strScrMVal As String
        Private stropbrid As String

#End Region

#Region "Codes for Abstract Methods"

        '''----------------------------------------------------
        ''' Project	 : WELNONOFRW
        ''' 
        ''' <summary>
        ''' this function is used for getting the controls of the given screen.
        ''' </summary>
        '''--------------------------------------------------

#End Region


#Region "Property Procedures"
        ''' <summary>
        ''' Builds the initial response. FnAssgnEvToStr fills the context fields using a throwaway
        ''' DataSet, then the request is parsed again into dsRtn. The result pairs status "-1" with
        ''' XML rebuilt from dsRtn and any message in strerrmsg.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsXMlRetSch As New DataSet
                Dim StrRtn(2) As String
                ' The name is set before the parse, so the fresh DataSet is named DETAIL when
                ' FuncGetXMLString fills it.
                dsXMlRetSch.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, dsXMlRetSch)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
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
        ''' <summary>
        ''' This can be set from outside, but FnSetToDB overwrites the backing field with evScrId.
        ''' Its MC branch then moves the parent screen's unauthorised entry when the value is not
        ''' empty.
        ''' </summary>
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
        ''' Parses the request into DS and ColnEntVar and copies the ev* context entries into fields
        ''' the rest of the class relies on. Callers must run it before using strUnqID, strOPRTN,
        ''' strlang or strconn.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try

                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                ' Stored for later FuncCreateConnection calls that pass strconn, such as those in
                ' FnSetToDB, FnFetchFrmDB, FnRtnListItem and FnCallFrmUIEvent.
                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Example: strCrtdBy "ADM", StrMnuId "M7" and strCrtdDtTime "10 30" give "ADMM710
                ' 30", and the Replace below turns it into "ADMM71030". Every objtxn call of the
                ' request then uses this spaceless form.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")

            Catch ex As Exception
                Throw

            End Try

            ' The return value carries nothing; results reach callers through the fields set
            ' above.
            Return Nothing

        End Function


        ''' <summary>
        ''' Saves the screen according to the operation tag: NC and GC create, MC modifies, R
        ''' rejects, NF saves a draft and A approves. A connection keyed by strUnqID is opened
        ''' before branching. The Finally commits when StrCommitFld is "-1", rolls back otherwise,
        ''' and closes the connection, including after the early returns of MC and R.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()

            Try
                Dim lclRetString() As String = New String(2) {}
                Dim commitstring As String = "-1"
                Dim strchecksum As String
                Dim strLogDtTime As String
                Dim strDayDesc As String
                Dim strOptVal1 As String
                Dim strOptVal2 As String
                Dim strOptVal3 As String
                Dim strOptVal4 As String
                Dim strModXML As String
                Dim strModXML1 As String
                Dim strRejectXML As String
                Dim strApprXML As String

                ' Reset first, so a value left by an earlier call cannot steer this call's Finally
                ' toward rollback.
                StrCommitFld = "-1"
                ' Fills strOPRTN, strUnqID, strlang, StrMnuId and the other context fields. It
                ' must come before the branching and the connection call below.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = CType(dsRtn.Tables(0).Rows(0)("BrId"), String)
                ' These reads take row 0 of the first table. A missing column raises
                ' ArgumentException, and a DBNull value raises InvalidCastException on the String
                ' conversion. The Catch then sets StrCommitFld to "0", so the Finally rolls back.
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strPrdId = CType(dsRtn.Tables(0).Rows(0)("PrdID"), String)

                StrAccountId = CType(dsRtn.Tables(0).Rows(0)("AccountID"), String)

                Dim StrAssetDesc As String = CType(dsRtn.Tables(0).Rows(0)("AssetDesc"), String)
                Dim StrCategory As String = CType(dsRtn.Tables(0).Rows(0)("Category"), String)
                Dim StrAssetSubCategory As String = CType(dsRtn.Tables(0).Rows(0)("AssetSubCategory"), String)
                Dim StrHardDiskCapacity As String = CType(dsRtn.Tables(0).Rows(0)("HardDiskCapacity"), String)
                Dim StrRamCapacity As String = CType(dsRtn.Tables(0).Rows(0)("RamCapacity"), String)
                Dim StrSpeed As String = CType(dsRtn.Tables(0).Rows(0)("Speed"), String)
                Dim StrSellerCode As String = CType(dsRtn.Tables(0).Rows(0)("SellerCode"), String)
                Dim StrAssetType As String = CType(dsRtn.Tables(0).Rows(0)("AssetType"), String)
                Dim StrDateOfPurchase As String = CType(dsRtn.Tables(0).Rows(0)("DateOfPurchase"), String)
                Dim StrInvoiceNo As String = CType(dsRtn.Tables(0).Rows(0)("InvoiceNo"), String)
                Dim StrInvoiceDate As String = CType(dsRtn.Tables(0).Rows(0)("InvoiceDate"), String)
                Dim StrDateOfInstall As String = CType(dsRtn.Tables(0).Rows(0)("DateOfInstall"), String)
                Dim StrQty As String = CType(dsRtn.Tables(0).Rows(0)("Qty"), String)
                Dim StrPriceForQty As String = CType(dsRtn.Tables(0).Rows(0)("PriceForQty"), String)
                Dim StrTotalPrice As String = CType(dsRtn.Tables(0).Rows(0)("TotalPrice"), String)
                Dim StrBasePrice As String = CType(dsRtn.Tables(0).Rows(0)("BasePrice"), String)
                Dim StrCGSTAmount As String = CType(dsRtn.Tables(0).Rows(0)("CGSTAmount"), String)
                Dim StrCGSTpercentage As String = CType(dsRtn.Tables(0).Rows(0)("CGSTpercentage"), String)
                Dim StrSGSTAmount As String = CType(dsRtn.Tables(0).Rows(0)("SGSTAmount"), String)
                Dim StrSGSTpercentage As String = CType(dsRtn.Tables(0).Rows(0)("SGSTpercentage"), String)
                Dim StrUTGSTAmount As String = CType(dsRtn.Tables(0).Rows(0)("UTGSTAmount"), String)
                Dim StrUTGSTpercentage As String = CType(dsRtn.Tables(0).Rows(0)("UTGSTpercentage"), String)
                Dim StrIGSTAmount As String = CType(dsRtn.Tables(0).Rows(0)("IGSTAmount"), String)
                Dim StrIGSTpercentage As String = CType(dsRtn.Tables(0).Rows(0)("IGSTpercentage"), String)
                Dim StrTDSAmount As String = CType(dsRtn.Tables(0).Rows(0)("TDSAmount"), String)
                Dim StrTDSpercentage As String = CType(dsRtn.Tables(0).Rows(0)("TDSpercentage"), String)
                Dim StrOnNumberOf As String = CType(dsRtn.Tables(0).Rows(0)("OnNumberOf"), String)
                Dim StrServiceProvider As String = CType(dsRtn.Tables(0).Rows(0)("ServiceProvider"), String)
                Dim StrGuranteePeriod As String = CType(dsRtn.Tables(0).Rows(0)("GuranteePeriod"), String)
                Dim StrGuranteeExpenseDate As String = CType(dsRtn.Tables(0).Rows(0)("GuranteeExpDate"), String)
                Dim StrPolicyNo As String = CType(dsRtn.Tables(0).Rows(0)("PolicyNo"), String)
                Dim StrDateOfInsurance As String = CType(dsRtn.Tables(0).Rows(0)("DateOfInsurance"), String)
                Dim StrDateOfExpiry As String = CType(dsRtn.Tables(0).Rows(0)("DateOfExpiry"), String)
                Dim StrInsuranceCompanyValue As String = CType(dsRtn.Tables(0).Rows(0)("InsuranceCompanyValue"), String)
                Dim StrInsuranceValue As String = CType(dsRtn.Tables(0).Rows(0)("InsuranceValue"), String)
                Dim StrPremiumPaid As String = CType(dsRtn.Tables(0).Rows(0)("PremiumPaid"), String)
                Dim StrProvisionForDepreciation As String = CType(dsRtn.Tables(0).Rows(0)("ProvForDepre"), String)
                Dim StrClosureMode As String = CType(dsRtn.Tables(0).Rows(0)("ClosureMode"), String)
                Dim StrClosureDate As String = CType(dsRtn.Tables(0).Rows(0)("ClosureDate"), String)
                Dim StROldAcctLink As String = CType(dsRtn.Tables(0).Rows(0)("OldAcctLink"), String)
                Dim StrSplRmk1 As String = CType(dsRtn.Tables(0).Rows(0)("SplRmk1"), String)
                Dim StrSplRmk2 As String = CType(dsRtn.Tables(0).Rows(0)("SplRmk2"), String)
                ' The screen ID overwrites _ParentMnuId here, and the MC branch below tests this
                ' value.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strDayDesc = CType(dsRtn.Tables(0).Rows(0)("AssetDesc"), String)
                ' Draft key from the control-definition table. The GC branch deletes the draft
                ' with this key once the record is created.
                strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
                ' Example: BrId "01", PrdID "FA" and AccountID "105" give "01|FA|105".
                ' FnInsertUnAuth, FnUpdateUnAuth, FnDelUnAuthRecs and FnApprove receive this
                ' three-part key here, while FnFetchFrmDB builds a four-part key that includes
                ' SellerCode.
                strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("AccountID")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = CType(dsRtn.Tables(0).Rows(0)("AssetDesc"), String)
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Within this method, only this branch begins a transaction before writing.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.SingleTxn)

                    strchecksum = "Y"

                    ' Creates the purchase record. The whole request XML travels with the
                    ' split-out field values, and strOPRTN tells the data layer whether the call
                    ' is NC or GC.
                    strLclRet = objdal.FuncFAM_sConPurchase(strUnqID, StrBrId, strXml,
                                                            strPrdId, StrAccountId, StrAssetDesc, StrCategory, StrAssetSubCategory, StrHardDiskCapacity, StrRamCapacity, StrSpeed,
                                                            StrSellerCode, StrAssetType, StrDateOfPurchase,
                                                            StrInvoiceNo, StrInvoiceDate, StrDateOfInstall, StrQty,
                                                            StrPriceForQty, StrTotalPrice, StrBasePrice,
                                                            StrCGSTAmount, StrCGSTpercentage, StrSGSTAmount,
                                                            StrSGSTpercentage, StrUTGSTAmount, StrUTGSTpercentage,
                                                            StrIGSTAmount, StrIGSTpercentage, StrTDSAmount, StrTDSpercentage,
                                                            StrOnNumberOf, StrGuranteePeriod, StrGuranteeExpenseDate, StrServiceProvider,
                                                            StrProvisionForDepreciation, StrClosureMode, StrClosureDate,
                                                            StrPolicyNo, StrDateOfInsurance, StrDateOfExpiry,
                                                            StrInsuranceCompanyValue, StrInsuranceValue, StrPremiumPaid, StROldAcctLink, StrSplRmk1, StrSplRmk2, AllowOverride, strlang,
                                                            strOptVal1, strCrtdBy, strOptVal2, strOPRTN)

                    ' Any status other than "-1" marks the call for rollback. On "-1", the text in
                    ' the second slot becomes the running message.
                    If Not (strLclRet(0) = "-1") Then
                        StrCommitFld = "0"
                    Else
                        StrCommitFld = "-1"
                        strerrmsg = strLclRet(1)
                    End If

                    ' After a successful create, the serialised screen goes into the unauthorised
                    ' queue under StrMnuId and strScrMnVal. A failed insert marks rollback.
                    If StrCommitFld = "-1" Then
                        strScrChangXML = objTTDepr.FnDSToXML(dsRtn)
                        lclRetString = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                        If lclRetString(0) <> "-1" Then StrCommitFld = "0"
                    End If

                    strScrChangXML = objTDll.FnDSToXML(dsRtn)


                    ' The unauthorised entry is then updated with the same XML, whether or not the
                    ' insert above ran. A failed update also marks rollback.
                    StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                    If StrRet(0) <> "-1" Then StrCommitFld = "0"

                    If strOPRTN = "GC" Then

                        ' A record created from a draft removes that draft inside the same
                        ' transaction. Failure marks rollback and adds resource message P027 as a
                        ' validation entry.
                        strLclRet = objdraft.FnDeleteDraft(strUnqID, strPKID)

                        If Not (strLclRet(0) = "-1") Then
                            StrCommitFld = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P027", "validation", objTheDll.FNReadResource("P027", strlang, "MSG"), "")
                        End If
                    End If
                    ' Example: the create returns "-1" and FnUpdateUnAuth returns "0", so
                    ' StrCommitFld is "0" while strLclRet(0) is still "-1". The status is forced
                    ' to "0", and the message list is replaced rather than appended: it holds E001
                    ' alone because the base passed is empty.
                    If StrCommitFld = "0" And strLclRet(0) = "-1" Then
                        strLclRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If
                ElseIf strOPRTN = "MC" Then
                    ' The modified screen is serialised before the unauthorised-entry handling
                    ' below, which stores this XML.
                    strModXML = objTDll.FnDSToXML(dsRtn)

                    strModXML1 = objTDll.FnDSToXML(dsRtn)
                    ' With a parent screen ID, existing unauthorised entries for this menu and key
                    ' are deleted first, then the parent's entry is fetched. A "0" fetch leads to
                    ' inserting the modified XML under the parent menu and, if that insert returns
                    ' "-1", again under this menu. Otherwise the entry goes under this menu alone.
                    If Not _ParentMnuId = "" Then
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) = "0" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDtTime, strModXML)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDtTime, strModXML)
                                If Not strLclRet(0) = "-1" Then
                                    commitstring = "0"
                                End If
                            Else
                                commitstring = "0"
                            End If
                        Else
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDtTime, strModXML)
                            If Not strLclRet(0) = "-1" Then
                                commitstring = "0"
                            End If
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strLogDtTime, strModXML)
                        If Not strLclRet(0) = "-1" Then
                            commitstring = "0"
                        End If
                    End If


                    ' Modify call. Its parameters run in a different order from the create call
                    ' above (invoice fields before the dates, and no Category), so a field added
                    ' to the screen must be placed by position in each call separately.
                    strLclRet = objdal.FuncFAM_sMODUPDPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, StrAssetDesc, StrAssetSubCategory, StrHardDiskCapacity, StrRamCapacity, StrSpeed,
                                                    StrSellerCode, StrAssetType,
                                                    StrInvoiceNo, StrInvoiceDate,
                                                    StrDateOfPurchase, StrDateOfInstall, StrQty,
                                                    StrPriceForQty, StrTotalPrice, StrBasePrice,
                                                    StrCGSTAmount, StrCGSTpercentage, StrSGSTAmount,
                                                    StrSGSTpercentage, StrUTGSTAmount, StrUTGSTpercentage,
                                                    StrIGSTAmount, StrIGSTpercentage, StrTDSAmount, StrTDSpercentage,
                                                    StrOnNumberOf, StrGuranteePeriod, StrGuranteeExpenseDate, StrServiceProvider,
                                                    StrPolicyNo, StrDateOfInsurance, StrDateOfExpiry,
                                                    StrInsuranceCompanyValue, StrInsuranceValue, StrPremiumPaid,
                                                     StrProvisionForDepreciation, StrClosureMode, StrClosureDate, StROldAcctLink, StrSplRmk1, StrSplRmk2, strXml, AllowOverride)
                    ' A "-1" from the modify takes the E001 path and rolls back; any other value
                    ' appends P001 and commits. StrRet(0) is "-1" in both cases.
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' The response is built into the StrRet field and returned at once. The
                    ' Finally still runs: StrCommitFld is still "-1", so it calls
                    ' FuncCommitTransaction and then closes the connection.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    Return StrRet
                ElseIf strOPRTN = "R" Then

                    strRejectXML = objTDll.FnDSToXML(dsRtn)
                    ' Reject passes the request XML and strOPRTN to the data layer. The value
                    ' fields come from the request, not from a stored record.
                    strLclRet = objdal.FuncFAM_sPurchaseAPP1(strUnqID, strXml, StrBrId, strPrdId, StrAccountId, StrSellerCode, StrAssetType,
                                                    StrInvoiceNo,
                                                    StrDateOfPurchase, StrDateOfInstall, StrQty,
                                                    StrPriceForQty, StrTotalPrice, StrBasePrice,
                                                    StrCGSTAmount, StrCGSTpercentage, StrSGSTAmount,
                                                    StrSGSTpercentage, StrUTGSTAmount, StrUTGSTpercentage,
                                                    StrIGSTAmount, StrIGSTpercentage, StrTDSAmount, StrTDSpercentage,
                                                    StrOnNumberOf, StrGuranteePeriod, StrGuranteeExpenseDate, StrServiceProvider,
                                                    StrProvisionForDepreciation, StrClosureMode, StrClosureDate, StrSplRmk1, StrSplRmk2, AllowOverride, strOptVal3, strOptVal4, strOPRTN, "")

                    ' "0" takes the E001 path with rollback. Any other status removes the
                    ' unauthorised entries for this key, adds P004 and commits.
                    If strLclRet(0) = "0" Then
                        'error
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
                    ' The draft save is delegated. FnSetDraft reparses the request and runs its
                    ' own transaction on the same strUnqID, and its result array goes to the
                    ' shared tail below.
                    strLclRet = FnSetDraft(strXml)
                ElseIf strOPRTN = "A" Then

                    strApprXML = objTDll.FnDSToXML(dsRtn)
                    Dim objUnAuth As New TTUnAuthorized
                    Dim DsUnAuth As New DataSet
                    Dim objStrManip As New StrManip
                    Dim strApprRet() As String
                    Dim strkey As String
                    ' FnApprove's status picks the path: "1" continues with the stored-record
                    ' approval below, and "2" to "5" each select a resource key.
                    strApprRet = objUnAuth.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strApprRet(0) = "1" Then
                        ' The approval result is wrapped twice: the outer XML's first cell holds
                        ' the stored screen XML. That XML becomes the new dsRtn and is
                        ' reserialised as the XML passed to the data layer. The separate field
                        ' values still come from the original request.
                        DsUnAuth = objTDll.FnXMLToDS(objTDll.FnXMLToDS(strApprRet(1), "").Tables(0).Rows(0)(0), "")
                        dsRtn = DsUnAuth.Copy()
                        strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        strLclRet = objdal.FuncFAM_sPurchaseAPP(strUnqID, strXml, StrOprBrId, strPrdId, StrAccountId, StrSellerCode, StrAssetType,
                                                StrInvoiceNo,
                                                StrDateOfPurchase, StrDateOfInstall, StrQty,
                                                StrPriceForQty, StrTotalPrice, StrBasePrice,
                                                StrCGSTAmount, StrCGSTpercentage, StrSGSTAmount,
                                                StrSGSTpercentage, StrUTGSTAmount, StrUTGSTpercentage,
                                                StrIGSTAmount, StrIGSTpercentage, StrTDSAmount, StrTDSpercentage,
                                                StrOnNumberOf, StrGuranteePeriod, StrGuranteeExpenseDate, StrServiceProvider,
                                                StrProvisionForDepreciation, StrClosureMode, StrClosureDate, StrSplRmk1, StrSplRmk2, AllowOverride, strOptVal3, strOptVal4, strOPRTN, "")

                        ' "-1" deletes the unauthorised entries, adds P003 and commits; any other
                        ' status adds E001 and rolls back.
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
                    ElseIf strApprRet(0) = "2" Then
                        strkey = "P014"

                    ElseIf strApprRet(0) = "3" Then
                        strkey = "P007"

                    ElseIf strApprRet(0) = "4" Then
                        strkey = "V040"

                    ElseIf strApprRet(0) = "5" Then
                        strkey = "P008"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strkey, "Process", objStrManip.FNReadResource(strkey, strlang, "MSG"), "")
                    End If
                End If
                ' Shared tail for the branches that do not return early. Slot 1 of strLclRet
                ' becomes the response XML, while slot 0 keeps the status of the last sub-call the
                ' branch made.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

            Catch ex As Exception
                ' Marks rollback, so the Finally does not commit partial work while the exception
                ' propagates.
                StrCommitFld = "0"
                Throw

            Finally
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function
        ''' <summary>
        ''' Runs the data layer's child-approval check for the account named in TBLCONTROL and
        ''' CUS_tShrAcctMst, as of the business date in the context. Results go back through the
        ''' ByRef strLclRet; on a "0" check, each returned row becomes an ERROR message. The
        ''' function has no Return, so it yields Nothing and callers must read strLclRet.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try
                Dim TmpCIntCtr As Int32
                Dim TmpClastCnt As Int32
                Dim strCurBusnsDt As String
                Dim strAcctID As String
                Dim strRtnDs As DataSet
                Dim strRetStr() As String = New String(2) {}
                Dim strMsgParam As String

                ' ColnEntVar must already hold the current request's context, because this method
                ' parses no XML itself.
                strCurBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                StrBrId = CType(ds.Tables("TBLCONTROL").Rows(0)("BrID"), String)
                strPrdId = CType(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"), String)
                strAcctID = CType(ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID"), String)

                strRetStr = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strCurBusnsDt)

                ' A "0" already in strLclRet seeds strerrmsg with its message, so the child errors
                ' are appended after it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                strRtnDs = New DataSet

                If strRetStr(0) = "0" Then
                    strRtnDs = objTDll.FnXMLToDS(strRetStr(1), "")
                    ' Example: three error rows give an upper bound of 2, so the loop visits rows
                    ' 0, 1 and 2. With no rows the bound is -1 and the loop is skipped.
                    TmpClastCnt = strRtnDs.Tables(0).Rows.Count - 1
                    For TmpCIntCtr = 0 To TmpClastCnt
                        strLclRet(0) = strRetStr(0)
                        strerrmsg1 = objTDll.FNReadResource(strRtnDs.Tables(0).Rows(TmpCIntCtr).Item("ERRORNO"), strlang, "MSG")
                        ' Each row's ERRORNO selects a resource text, and its VALUE is substituted
                        ' into that text before the entry is appended. Slot 1 then holds the whole
                        ' list so far after each pass.
                        strMsgParam = clsXMLMessage.FnAssgnMsgParam(strRtnDs.Tables(0).Rows(TmpCIntCtr).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strRtnDs.Tables(0).Rows(TmpCIntCtr).Item("ERRORNO"), "ERROR", strMsgParam, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If

            Catch ex As Exception
                Throw
            End Try


        End Function

        ''' <summary>
        ''' Loads data for the screen by operation tag: M reads a stored purchase, N proposes a new
        ''' account number, U loads an unauthorised entry, G loads a draft, and V validates the key
        ''' and reads the record. The Finally closes the connection; the V path that refuses an "O"
        ''' record is the one place here that calls commit.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Try
                Dim StrRtUnAuth() As String
                Dim strUnAuthPK As String

                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = CType(dsRtn.Tables(0).Rows(0)("BrId"), String)
                strPrdId = CType(dsRtn.Tables(0).Rows(0)("PrdID"), String)

                StrAccountId = CType(dsRtn.Tables(0).Rows(0)("AccountID"), String)

                strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
                ' Example: BrId "01", SellerCode "S9", PrdID "FA" and AccountID "105" give
                ' "01|S9|FA|105".
                strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("SellerCode") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("AccountID")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = CType(dsRtn.Tables(0).Rows(0)("AssetDesc"), String)
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strOPRTN = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' The selected record's XML in slot 1 is parsed into dsAdd. Slot 0 is set to
                    ' "-1" once the copy below is done.
                    StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)

                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                    If dsAdd.Tables(0).Rows(0).Item("AcctStat") = "L" Then

                    End If
                    ' Copies stored values over the request's row. The stored table must be named
                    ' "table", and two columns are renamed on the way: InsuCompaValue feeds
                    ' InsuranceCompanyValue and AddAcct feeds OldAcctLink.
                    dsRtn.Tables(0).Rows(0).Item("AssetDesc") = dsAdd.Tables("table").Rows(0).Item("AssetDesc")
                    dsRtn.Tables(0).Rows(0).Item("Category") = dsAdd.Tables("table").Rows(0).Item("Category")
                    dsRtn.Tables(0).Rows(0).Item("AssetSubCategory") = dsAdd.Tables("table").Rows(0).Item("AssetSubCategory")
                    dsRtn.Tables(0).Rows(0).Item("HardDiskCapacity") = dsAdd.Tables("table").Rows(0).Item("HardDiskCapacity")
                    dsRtn.Tables(0).Rows(0).Item("RamCapacity") = dsAdd.Tables("table").Rows(0).Item("RamCapacity")
                    dsRtn.Tables(0).Rows(0).Item("Speed") = dsAdd.Tables("table").Rows(0).Item("Speed")
                    dsRtn.Tables(0).Rows(0).Item("SellerCode") = dsAdd.Tables("table").Rows(0).Item("SellerCode")
                    dsRtn.Tables(0).Rows(0).Item("AssetType") = dsAdd.Tables("table").Rows(0).Item("AssetType")
                    dsRtn.Tables(0).Rows(0).Item("InvoiceNo") = dsAdd.Tables("table").Rows(0).Item("InvoiceNo")
                    dsRtn.Tables(0).Rows(0).Item("InvoiceDate") = dsAdd.Tables("table").Rows(0).Item("InvoiceDate")
                    dsRtn.Tables(0).Rows(0).Item("DateOfPurchase") = dsAdd.Tables("table").Rows(0).Item("DateOfPurchase")
                    dsRtn.Tables(0).Rows(0).Item("DateOfInstall") = dsAdd.Tables("table").Rows(0).Item("DateOfInstall")
                    dsRtn.Tables(0).Rows(0).Item("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                    dsRtn.Tables(0).Rows(0).Item("PriceForQty") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                    dsRtn.Tables(0).Rows(0).Item("TotalPrice") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")
                    dsRtn.Tables(0).Rows(0).Item("BasePrice") = dsAdd.Tables("table").Rows(0).Item("BasePrice")
                    dsRtn.Tables(0).Rows(0).Item("CGSTAmount") = dsAdd.Tables("table").Rows(0).Item("CGSTAmount")
                    dsRtn.Tables(0).Rows(0).Item("CGSTpercentage") = dsAdd.Tables("table").Rows(0).Item("CGSTpercentage")
                    dsRtn.Tables(0).Rows(0).Item("SGSTAmount") = dsAdd.Tables("table").Rows(0).Item("SGSTAmount")
                    dsRtn.Tables(0).Rows(0).Item("SGSTpercentage") = dsAdd.Tables("table").Rows(0).Item("SGSTpercentage")
                    dsRtn.Tables(0).Rows(0).Item("UTGSTAmount") = dsAdd.Tables("table").Rows(0).Item("UTGSTAmount")
                    dsRtn.Tables(0).Rows(0).Item("UTGSTpercentage") = dsAdd.Tables("table").Rows(0).Item("UTGSTpercentage")
                    dsRtn.Tables(0).Rows(0).Item("IGSTAmount") = dsAdd.Tables("table").Rows(0).Item("IGSTAmount")
                    dsRtn.Tables(0).Rows(0).Item("IGSTpercentage") = dsAdd.Tables("table").Rows(0).Item("IGSTpercentage")
                    dsRtn.Tables(0).Rows(0).Item("TDSAmount") = dsAdd.Tables("table").Rows(0).Item("TDSAmount")
                    dsRtn.Tables(0).Rows(0).Item("TDSpercentage") = dsAdd.Tables("table").Rows(0).Item("TDSpercentage")
                    dsRtn.Tables(0).Rows(0).Item("OnNumberOf") = dsAdd.Tables("table").Rows(0).Item("OnNumberOf")
                    dsRtn.Tables(0).Rows(0).Item("GuranteePeriod") = dsAdd.Tables("table").Rows(0).Item("GuranteePeriod")
                    dsRtn.Tables(0).Rows(0).Item("GuranteeExpDate") = dsAdd.Tables("table").Rows(0).Item("GuranteeExpDate")
                    dsRtn.Tables(0).Rows(0).Item("ServiceProvider") = dsAdd.Tables("table").Rows(0).Item("ServiceProvider")
                    dsRtn.Tables(0).Rows(0).Item("ProvForDepre") = dsAdd.Tables("table").Rows(0).Item("ProvForDepre")
                    dsRtn.Tables(0).Rows(0).Item("PolicyNo") = dsAdd.Tables("table").Rows(0).Item("PolicyNo")
                    dsRtn.Tables(0).Rows(0).Item("DateOfInsurance") = dsAdd.Tables("table").Rows(0).Item("DateOfInsurance")
                    dsRtn.Tables(0).Rows(0).Item("DateOfExpiry") = dsAdd.Tables("table").Rows(0).Item("DateOfExpiry")
                    dsRtn.Tables(0).Rows(0).Item("InsuranceCompanyValue") = dsAdd.Tables("table").Rows(0).Item("InsuCompaValue")
                    dsRtn.Tables(0).Rows(0).Item("InsuranceValue") = dsAdd.Tables("table").Rows(0).Item("InsuranceValue")
                    dsRtn.Tables(0).Rows(0).Item("PremiumPaid") = dsAdd.Tables("table").Rows(0).Item("PremiumPaid")
                    dsRtn.Tables(0).Rows(0).Item("ClosureMode") = dsAdd.Tables("table").Rows(0).Item("ClosureMode")
                    dsRtn.Tables(0).Rows(0).Item("ClosureDate") = dsAdd.Tables("table").Rows(0).Item("ClosureDate")
                    dsRtn.Tables(0).Rows(0).Item("OldAcctLink") = dsAdd.Tables("table").Rows(0).Item("AddAcct")
                    dsRtn.Tables(0).Rows(0).Item("SplRmk1") = dsAdd.Tables("table").Rows(0).Item("SplRmk1")
                    dsRtn.Tables(0).Rows(0).Item("SplRmk2") = dsAdd.Tables("table").Rows(0).Item("SplRmk2")
                    StrRet(0) = "-1"

                ElseIf strOPRTN = "N" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    strPrdId = CType(dsRtn.Tables(0).Rows(0)("PrdID"), String)
                    ' The product ID serves as the sequence purpose and the branch as its
                    ' location, so each product and branch pair draws its own numbers through
                    ' FnGetAutoNum.
                    dsRtn.Tables(0).Rows(0).Item("AccountID") = FnGetAutoNum(strUnqID, strPrdId, StrBrId)
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "U" Then
                    strUnAuthPK = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
                    ' The unauthorised entry is found by its HDU_PK_ID key. Its XML is wrapped
                    ' twice: the first parse yields a table whose first cell holds the screen XML,
                    ' which is parsed next into dsRtn.
                    StrRtUnAuth = objUnAuth.FnGETUnAuth(strUnqID, strUnAuthPK)
                    If StrRtUnAuth(0) = "-1" Then

                        dsRtn = objTTDepr.FnXMLToDS(StrRtUnAuth(1), "")

                        dsRtn = objTTDepr.FnXMLToDS(dsRtn.Tables(0).Rows(0)(0), "")
                        StrRet(0) = "-1"

                    Else
                        ' Any status but "-1" leaves dsRtn as the request and reports V017 with
                        ' status "0".
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTTDepr.FNReadResource("V017", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                ElseIf strOPRTN = "G" Then

                    ' This local dsdraft hides the field of the same name for this branch.
                    Dim dsdraft As DataSet
                    Dim dsdraft1 As DataSet
                    Dim strRetDraft() As String
                    dsdraft = New DataSet
                    dsdraft1 = New DataSet
                    strRetDraft = objdraft.FnGetDraft(strUnqID, strPKID)
                    dsdraft = objTheDll.FnXMLToDS(strRetDraft(1), "")
                    dsdraft1 = objTheDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                    ' The stored draft's HDU_PK_ID is replaced with the current key. A later NF
                    ' save then finds a non-empty key and updates this draft rather than inserting
                    ' a new one.
                    dsdraft1.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID

                    ' Returns early with the draft data, so evTaskName is not set to ChkLstBoxLoad
                    ' on this path. The integer -1 is stored as the string "-1" in the array.
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsdraft1, strerrmsg)
                    StrRet(0) = -1
                    Return StrRet

                ElseIf strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' Key validation works on ds, which FnAssgnEvToStr filled from the same
                    ' request, while the existence check below works on dsRtn.
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))

                    ' Status "0" from key validation is returned unchanged, "-1" continues to the
                    ' existence check, and any other status reports P019.
                    If Ret(0) = "0" Then
                        StrRet(0) = Ret(0)
                        StrRet(1) = Ret(1)
                        Return StrRet
                    ElseIf Ret(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        ' An existence check returning "0" is reported to the caller as status
                        ' "1", with the check's message in slot 1.
                        If strLclRet(0) = "0" Then

                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        Else

                            StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                            DsSel = New DataSet
                            DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                            ' A record whose AcctStat is "O" is refused with a fixed P020 message
                            ' and status "0". The response is built from the unchanged request
                            ' data.
                            If DsSel.Tables(0).Rows(0).Item("AcctStat") = "O" Then
                                StrRet(0) = "0"
                                strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UNApproved records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"

                                objtxn.FuncCommitTransaction(strUnqID)

                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                                Return StrRet
                            Else
                                ' Copies into the TBLCONTROL table by name, unlike the M branch,
                                ' which writes table 0. Category is not copied here, while the two
                                ' renamed columns are mapped as in M.
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetDesc") = DsSel.Tables(0).Rows(0).Item("AssetDesc")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetSubCategory") = DsSel.Tables(0).Rows(0).Item("AssetSubCategory")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("HardDiskCapacity") = DsSel.Tables(0).Rows(0).Item("HardDiskCapacity")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("RamCapacity") = DsSel.Tables(0).Rows(0).Item("RamCapacity")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Speed") = DsSel.Tables(0).Rows(0).Item("Speed")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SellerCode") = DsSel.Tables(0).Rows(0).Item("SellerCode")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetType") = DsSel.Tables(0).Rows(0).Item("AssetType")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo") = DsSel.Tables(0).Rows(0).Item("InvoiceNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceDate") = DsSel.Tables(0).Rows(0).Item("InvoiceDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfPurchase") = DsSel.Tables(0).Rows(0).Item("DateOfPurchase")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfInstall") = DsSel.Tables(0).Rows(0).Item("DateOfInstall")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Qty") = DsSel.Tables(0).Rows(0).Item("Qty")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PriceForQty") = DsSel.Tables(0).Rows(0).Item("PriceForQty")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalPrice") = DsSel.Tables(0).Rows(0).Item("TotalPrice")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BasePrice") = DsSel.Tables(0).Rows(0).Item("BasePrice")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("CGSTAmount") = DsSel.Tables(0).Rows(0).Item("CGSTAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("CGSTpercentage") = DsSel.Tables(0).Rows(0).Item("CGSTpercentage")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SGSTAmount") = DsSel.Tables(0).Rows(0).Item("SGSTAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SGSTpercentage") = DsSel.Tables(0).Rows(0).Item("SGSTpercentage")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("UTGSTAmount") = DsSel.Tables(0).Rows(0).Item("UTGSTAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("UTGSTpercentage") = DsSel.Tables(0).Rows(0).Item("UTGSTpercentage")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("IGSTAmount") = DsSel.Tables(0).Rows(0).Item("IGSTAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("IGSTpercentage") = DsSel.Tables(0).Rows(0).Item("IGSTpercentage")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TDSAmount") = DsSel.Tables(0).Rows(0).Item("TDSAmount")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("TDSpercentage") = DsSel.Tables(0).Rows(0).Item("TDSpercentage")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("OnNumberOf") = DsSel.Tables(0).Rows(0).Item("OnNumberOf")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("GuranteePeriod") = DsSel.Tables(0).Rows(0).Item("GuranteePeriod")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("GuranteeExpDate") = DsSel.Tables(0).Rows(0).Item("GuranteeExpDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ServiceProvider") = DsSel.Tables(0).Rows(0).Item("ServiceProvider")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ProvForDepre") = DsSel.Tables(0).Rows(0).Item("ProvForDepre")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PolicyNo") = DsSel.Tables(0).Rows(0).Item("PolicyNo")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfInsurance") = DsSel.Tables(0).Rows(0).Item("DateOfInsurance")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfExpiry") = DsSel.Tables(0).Rows(0).Item("DateOfExpiry")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("InsuranceCompanyValue") = DsSel.Tables(0).Rows(0).Item("InsuCompaValue")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("InsuranceValue") = DsSel.Tables(0).Rows(0).Item("InsuranceValue")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PremiumPaid") = DsSel.Tables(0).Rows(0).Item("PremiumPaid")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ClosureMode") = DsSel.Tables(0).Rows(0).Item("ClosureMode")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ClosureDate") = DsSel.Tables(0).Rows(0).Item("ClosureDate")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("OldAcctLink") = DsSel.Tables(0).Rows(0).Item("AddAcct")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SplRmk1") = DsSel.Tables(0).Rows(0).Item("SplRmk1")
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("SplRmk2") = DsSel.Tables(0).Rows(0).Item("SplRmk2")

                                StrRet(0) = "-1"
                            End If

                        End If
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If

                End If

                ' Written into the context before serialising, so the response carries evTaskName
                ' as ChkLstBoxLoad.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch ex As Exception
                Throw

            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try

        End Function

        ''' <summary>
        ''' Deletes a purchase record unless it is approved. It reads the context itself instead of
        ''' through FnAssgnEvToStr and opens the connection keyed by strUnqID. The branches choose
        ''' commit or rollback, and the Finally closes the connection.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim strLgDt As String
            Dim strRetVal() As String
            Dim strLocStrVal As String
            Try
                strRetVal = New String(2) {}

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLgDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                ' StrOprBrId comes from evBrID here and StrBrId from evBrId below; StrBrId is then
                ' replaced by the row's BrId further down.
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")


                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Unlike FnAssgnEvToStr, this does not remove spaces, so the key keeps any spaces
                ' in evDateTime.
                strUnqID = strUsrID & StrMnuId & strLogDtTime
                strconn = objBConfg.GetCnStr
                ' Three-part key, for example "01|FA|105", used to delete the unauthorised entries
                ' after the delete succeeds.
                strLocStrVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("AccountID")

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)

                StrBrId = CType(dsRtn.Tables(0).Rows(0)("BrId"), String)
                strPrdId = CType(dsRtn.Tables(0).Rows(0)("PrdID"), String)
                StrAccountId = CType(dsRtn.Tables(0).Rows(0)("AccountID"), String)

                strRetVal = objdal.FuncFAM_sSELPurchase1(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                DsSel = New DataSet
                DsSel = objTDll.FnXMLToDS(strRetVal(1), "")
                ' Approve "Y" blocks the delete. A fixed P020 message is returned with status "0",
                ' and FuncCommitTransaction is called before returning.
                If DsSel.Tables(0).Rows(0).Item("Approve") = "Y" Then
                    strRetVal(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"

                    objtxn.FuncCommitTransaction(strUnqID)

                    strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    strRetVal(0) = "0"
                    Return strRetVal
                End If

                ' When FnDeleteVendor returns "-1", the method adds E001 and rolls back. Other
                ' statuses remove the unauthorised entries, add P002 and commit. Slot 0 is "-1" in
                ' both cases.
                strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, strPrdId, StrAccountId)
                If strLclRet(0) = "-1" Then
                    strRetVal(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strLocStrVal, strlang)
                    strRetVal(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                strRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strRetVal

            Catch
                Throw

            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Looks up descriptions for the branch and the strSellerCode field, then writes the branch
        ''' name and seller code into row 0 of LON_tInstEnt. The columns are added to
        ''' FAM_tMasterCreation when DBrID is absent there, so LON_tInstEnt must already hold DBrID
        ''' and DSellerCode, or the writes raise ArgumentException. Returns Nothing.
        ''' </summary>
        Private Function FnAssignDescrFlds(ByVal ds As DataSet)

            Try
                Dim strResul As String()
                Dim dschr As New DataSet
                strResul = objdal.FnGetDesc(strUnqID, StrBrId, strSellerCode)
                If strResul(0) = "-1" Then
                    dschr = objTheDll.FnXMLToDS(strResul(1), "")
                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ' Both columns are added on the test for DBrID alone. A table that holds
                        ' DSellerCode without DBrID would raise DuplicateNameException here.
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")

                    End If

                    ds.Tables("LON_tInstEnt").Rows(0)("DBrID") = dschr.Tables(0).Rows(0)("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0)("DSellerCode") = dschr.Tables(0).Rows(0)("SellerCode")
                End If

            Catch ex As Exception
                Throw
            End Try

        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            'Function to populate list items drop down

            Try
                Dim ColVar As New Collection
                Dim ValVar As New Collection
                Dim dsTemp As New DataSet
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                ' FnAssgnEvToStr has just set strUnqID and strconn, which this connection needs;
                ' the Finally closes it.
                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then

                    ' For LCharge, the product ID is bound as @P_PrdID, and an absent row or a
                    ' DBNull value binds "Manual". If the column is missing, strPrdId keeps
                    ' whatever an earlier call left.
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = CType(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"), String)

                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If
                    ColVar.Add("@P_PrdID")
                    ValVar.Add(strPrdId)
                End If

                ' The component is initialised before the query. Purposes other than LCharge are
                ' queried with empty parameter collections.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ValVar, ColVar)
                Dim strdsform As String = objTDll.FnDSToXML(DsObj)
                Return strdsform
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function


        ''' <summary>
        ''' Recomputes the guarantee expiry date from the screen's install date and guarantee
        ''' period. It returns the strLclRet field: slot 0 holds the data layer's status and slot 1
        ''' the rebuilt screen XML with GuranteeExpDate filled in.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)


            Try
                Dim Strrnt(2) As String

                Dim dsPostDate As New DataSet
                Dim dsGuarntee As DataSet

                ' strLclRet is the class field. The "-1" written here is replaced by the result of
                ' FnGetDescFld1 below.
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                StrDateofinstall = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DateOfInstall"), String)

                StrGuranteePeriod = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteePeriod"), String)

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' The data layer derives the expiry date from the two values, and its result XML's
                ' first row supplies GuranteeExpDate. A result with no rows raises
                ' IndexOutOfRangeException.
                strLclRet = objdal.FnGetDescFld1(strUnqID, StrDateofinstall, StrGuranteePeriod)
                dsGuarntee = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn.Tables("TBLCONTROL").Rows(0)("GuranteeExpDate") = dsGuarntee.Tables(0).Rows(0)("GuranteeExpDate")

                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)


                Return strLclRet


            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try

        End Function


#End Region


#Region "Setting Components to state of task"
        ''' <summary>
        ''' Appends control-state rows to TBLOMTASK in ds for the customer-detail controls. The
        ''' table and its columns must already exist, as FntaskMember creates them. Each FnTaskGroup
        ''' call passes its flags in the order enable, visible, read-only, row-hide, clear. There is
        ''' no Return, so callers get Nothing and read ds, which is changed in place.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                Dim yIsInvalid As Boolean = False
                ' U and H both become ReadOnly; any other mode, including an empty one, takes the
                ' editable branch.
                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"
                ' AM first adds rows for TXTConstCode and TXTPrdID as enabled, visible and
                ' read-only, ahead of the rows below.
                If strmode = "AM" Then
                    FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)

                End If
                If strmode <> "ReadOnly" Then
                    ' Example: editable with strCons "I" gives ENABLE "y", VISIBLE "y", READONLY
                    ' "n", ROWHIDE "n". Any other strCons disables the controls and sets ROWHIDE
                    ' "y".
                    If strCons = "I" Then
                        FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                    Else
                        FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                    End If
                Else
                    ' In read-only mode, strCons "I" keeps the controls visible but disabled and
                    ' read-only; otherwise they are read-only with their rows hidden.
                    If strCons = "I" Then
                        FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)


                    Else
                        FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)

                    End If
                End If


            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds TBLOMTASK in ds and fills it with control-state rows for the member section,
        ''' chosen by customer type and mode. Mem shows the section, NonMem hides it, and any other
        ''' type leaves the table holding just its blank first row. The function has no Return, so
        ''' it yields Nothing.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim yIsInvalid As Boolean = False
                Dim dtCols As DataColumnCollection
                Dim drNew As DataRow
                Dim strTaskName As String
                ' Removing a table that is not in ds raises ArgumentException, so the caller's
                ' DataSet must already contain TBLOMTASK.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' Example: after this row is added the count is 1. The first FnTaskGroup call with
                ' IsNewDataRow True targets index 1 and appends a row, so row 0 stays blank with
                ' DBNull in its columns.
                drNew = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(drNew)
                dtCols = ds.Tables("TBLOMTASK").Columns
                With dtCols
                    ' Columns are added after the blank row exists. DataTable accepts this and
                    ' gives the existing row DBNull in each new column.
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                strTaskName = ""
                If strCusType = "Mem" Then
                    strTaskName = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strTaskName = "HideMemDet"
                Else
                    strTaskName = ""
                End If

                If strmode = "U" Then strmode = "ReadOnly"
                If strmode = "H" Then strmode = "ReadOnly"
                If strTaskName = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then

                        FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                        ' The repatriation fields follow the WhetherRepatriate value in row 0 of
                        ' CUS_tShrAcctMst, so that table needs at least one row. A value of "Yes"
                        ' shows them; any other value takes the else branch.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                        Else
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If


                    Else

                        FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Else
                            ' Editable but not repatriating: the fields stay enabled, yet are
                            ' invisible with their rows hidden.
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                    End If


                ElseIf strTaskName = "HideMemDet" Then
                    ' Hiding member details hides these controls' rows while leaving them enabled.
                    ' TTFTXTConstituent gets no row on this path.
                    FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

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
        ''' Returns the next value of a sequence, creating the sequence first when it has no current
        ''' value. The two paths call GetNextValue differently: after creation it passes prefix and
        ''' suffix, otherwise strlocation alone.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim strCurVal As String
                Dim strNextVal As String
                With objseq
                    strCurVal = .GetCurrentValue(strUnqID, Purpose, "")
                    ' An empty current value is taken as a sequence not yet set up. It is
                    ' initialised with fixed parameters before the first value is drawn.
                    If strCurVal = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        ' The result XML's first table and row hold the value; a result without
                        ' rows raises IndexOutOfRangeException.
                        Return objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0)("Value")
                    End If
                    strNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0)("Value")
                End With
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes one TBLOMTASK row describing a control. A flag that is passed is stored as its
        ''' character, and a flag left as Nothing is stored as an empty string.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, _
                                    Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, _
                                    Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, _
                                    Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                ' Example: with 3 rows the index starts at 2, so without IsNewDataRow the call
                ' overwrites row 2. On an empty table the index -1 raises
                ' IndexOutOfRangeException.
                Dim intRowNo As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim drTask As DataRow
                If IsNewDataRow Then
                    ' With IsNewDataRow the index becomes the row count, which always satisfies
                    ' the test below, so a new row is appended and written.
                    intRowNo = intRowNo + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowNo Then
                        drTask = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(intRowNo)("CTLID") = CtlID
                ' A Char parameter left at Nothing holds Chr(0), which is what this comparison
                ' detects.
                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("ENABLE") = ""
                End If
                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("VISIBLE") = ""
                End If
                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("READONLY") = ""
                End If
                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("ROWHIDE") = ""
                End If
                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("CLEARCTL") = ""
                End If
                ' String comparison with Nothing treats an empty string as equal, so FOCUSTOCTRL
                ' is "" for both Nothing and "".
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRowNo)("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function

#End Region

#Region "Generate autonum through sequence"

        ''' <summary>
        ''' Saves the current screen as a draft in its own transaction on the strUnqID connection:
        ''' an empty HDU_PK_ID inserts a new draft, otherwise that draft is updated. The result
        ''' array carries the draft call's status and the response XML, and the Finally closes the
        ''' connection.
        ''' </summary>
        Private Function FnSetDraft(ByVal strXml As String) As String()
            Dim Draftstr() As String

            Try

                Draftstr = New String(2) {}
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                strconn = objBConfg.GetCnStr
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.SingleTxn)
                ' strTxnFlg records that a transaction is open, so the Catch rolls back only when
                ' one was begun.
                strTxnFlg = "Y"
                With objdraft
                    ' The draft is stored under the menu, record key and branch held in fields.
                    ' FnAssgnEvToStr and the key-building in FnSetToDB must therefore have run
                    ' first.
                    If dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = "" Then
                        Draftstr = .FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrBrId, "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                    Else
                        Draftstr = .FnUpdateDraft(strUnqID, CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String), "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                    End If

                End With


                ' Status "0" rolls back and reports P026; any other status commits and reports
                ' P005. strTxnFlg is cleared in both cases.
                If Draftstr(0) = "0" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strTxnFlg = "N"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "Process", objTDll.FNReadResource("P026", strlang, "MSG"), "")
                Else
                    objtxn.FuncCommitTransaction(strUnqID)
                    strTxnFlg = "N"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "Process", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                End If
                Draftstr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return Draftstr

            Catch
                If strTxnFlg = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        '''     Creates a new autonum for the given purpose
        ''' </summary>
        ''' <remarks>
        ''' Returns new unique id for the given purpose
        ''' </remarks>
        ''' <param name="strUnqID">Unique id for every function in a class</param>
        ''' <param name="strPurpose">Purpose for which new seq. no is generated</param>
        ''' <param name="strBrID">Branch for which the new account no is generated</param>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, _
        ByVal strBrID As String)

            ' Draws the next value for the purpose and branch, then hands it back through
            ' SetNextValue. If that reply's Changed column is not "0", its Value replaces the
            ' drawn number. When the first result has no table or no rows, the function falls
            ' through and returns Nothing.
            Try
                Dim dsTtRet As New DataSet
                Dim dsGetnext As New DataSet
                Dim strNewAcctNo As String
                Dim seq As DAComCon_SeqCreator = objseq
                dsTtRet = objTDll.FnXMLToDS(seq.GetNextValue(strUnqID, strPurpose, strBrID), "")

                If dsTtRet.Tables.Count > 0 Then
                    If dsTtRet.Tables(0).Rows.Count > 0 Then

                        strNewAcctNo = dsTtRet.Tables(0).Rows(0)("Value")

                        dsGetnext = objTDll.FnXMLToDS(seq.SetNextValue(strUnqID, strNewAcctNo, strPurpose, "", strBrID), "")

                        ' Example: GetNextValue gives "105" and SetNextValue replies Changed "1"
                        ' with Value "106", so "106" is returned. With Changed "0", the result
                        ' stays "105".
                        If dsGetnext.Tables(0).Rows(0)("Changed") <> "0" Then
                            strNewAcctNo = dsGetnext.Tables(0).Rows(0)("Value")

                        End If
                        Return strNewAcctNo
                    Else
                        seq = Nothing

                    End If
                Else
                    seq = Nothing

                End If

            Catch
                Throw
            Finally
            End Try
        End Function

        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrId As String)
            ' Reads the next value without calling SetNextValue; FnFetchFrmDB uses it to propose
            ' an account number for a new record. A result without rows returns Nothing, and a
            ' result with no table raises IndexOutOfRangeException.
            Try
                Dim dsTtRet As New DataSet
                Dim dsGetnext As New DataSet
                Dim strNewAcctNo As String
                Dim seq As DAComCon_SeqCreator = objseq
                dsTtRet = objTDll.FnXMLToDS(seq.GetNextValue(strUnqID, strPurpose, strBrId), "")
                If dsTtRet.Tables(0).Rows.Count > 0 Then

                    strNewAcctNo = dsTtRet.Tables(0).Rows(0)("Value")
                    Return strNewAcctNo
                Else
                    seq = Nothing

                End If

            Catch
                Throw
            Finally

            End Try
        End Function
#End Region


#Region "Private functions called within the class"

        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, _
                    ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, _
                    ByVal AccessdBy As String, ByVal Oprtn As String) As String


            ' Fills the approval and audit columns of the ITEMDET table in the given XML and
            ' returns it in attribute format. Create (NC, GC) and approve (A) consult FnChkApprv:
            ' "0" marks the row approved by "Auto". Otherwise a create leaves the row pending with
            ' SENDTOEDIT "Y", and MC records the modifier. Creator and date are written for each
            ' operation.
            Try

                Dim dsAdds As New DataSet
                Dim dtExist As DataTable
                Dim strRetApprv() As String
                dtExist = New DataTable
                strRetApprv = New String(2) {}


                dsAdds = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    strRetApprv = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strRetApprv(0) = "0" Then
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' FnAssignToDS skips empty values, so these empty entries only ensure the
                        ' columns exist; in a new column the cells stay DBNull.
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")

                    FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")

                ElseIf Oprtn = "MC" Then

                    FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    strRetApprv = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strRetApprv(0) = "0" Then
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' On approval without auto-approval the flags are still set to approved,
                        ' but LSTAPPRVDBY and LSTAPPRVDDT are not written.
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")

                End If

                FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")

                ' The result is the modified DataSet serialised in attribute form.
                Return objTDll.FnXMLInAttrFrmt(dsAdds)

            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sets a column value in a table, adding the column as String when absent. A new column
        ''' gets the value on every row; an existing column gets it on row inti alone. Empty values
        ''' are not written.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, _
                             ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")

            Dim i As Integer

            Try
                ' TblNumber is a String, so the table is looked up by name: the default "0" looks
                ' for a table named "0", and callers here pass ITEMDET.
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(i)(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                    End If
                End If


            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, _
                         ByVal ItmVal As String)


            Try

                ' Columns.Add raises DuplicateNameException when the column exists, and row 0 must
                ' exist, so this fits a fresh table with one row.
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try

        End Function


        ''' <summary>
        ''' Works like FnAssignToDS, but writes the value into every row whether or not the column
        ''' already existed; an empty value leaves the rows unchanged.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, _
                                     ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")


            Dim Colexists As Boolean
            Try
                Dim intColCnt As Int32
                Colexists = False
                ' Scans the columns one by one for a matching name before adding one.
                For intColCnt = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(intColCnt).ColumnName = strItmName Then
                        Colexists = True
                        Exit For
                    End If
                Next
                If Not Colexists Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If
                For intColCnt = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(intColCnt)(strItmName) = strItmVal.ToString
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
