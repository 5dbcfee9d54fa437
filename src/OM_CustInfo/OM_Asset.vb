' Handles one screen's asset purchase records. Each public entry point parses the screen's XML
' request into the shared entity collection ColnEntVar and the DataSet dsRtn, and fills class
' fields such as strUnqID, strOPRTN, strlang and strconn. It then dispatches on the operation tag
' to the DAL, the unauthorized-queue and the message helpers, and answers with a three-slot string
' array whose slot 1 is the re-serialized screen XML. The connection is opened, committed or
' rolled back, and closed under the key strUnqID, so the parse must come first. Because state
' lives in fields, each call overwrites what the previous one left. Helper methods append rows to
' table TBLOMTASK that tell the screen which controls to enable, show, lock, hide or clear.
Imports System.Data.Common
Imports DAL_CustInfo

Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.CUS.DAL
Imports WELNONO.DAL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONO.BL_CustInfo
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTXMLMessage
Namespace OM_CustInfo
''' <summary>
''' There is no constructor, so every helper object below is created with the instance. The string,
''' array and DataSet fields carry values from one step of a request to the next. Calls on one
''' instance share these fields and overwrite them.
''' </summary>
Public Class OM_Asset
    'objBL declaration
    Dim objBbkConfig As New CBS_Config
    Dim strUsrID, strLogDtTime As String
    Dim objBL As New ClsBL_Purchase
    Dim objdraft As New DAL_Draft
    ''' <summary>
    ''' Every purchase read, write, approval, reject and delete goes through this object. Each call
    ''' returns a string array, and the branches compare its slot 0 with "-1".
    ''' </summary>
    Dim objdal As New clsDAL_Asset
    Dim objdalcom As New clsDAL_CusComFunctions
    Dim ObjWELNONO As New clsWELNONO
    Dim objTDll As New StrManip
    Dim objTheDll As New StrManip
    Dim objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Parses request XML into ColnEntVar plus a DataSet, serializes both back for the reply, and
    ''' builds ERRMSG text through FuncAppendMessage.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction calls on this object are keyed by strUnqID. Every method here
    ''' that opens a connection closes it in its Finally block under the same key.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New clsWELNONO
    Dim objBSyGen As New WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' This is the sequence source shared by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum.
    ''' </summary>
    Dim objseq As New DAComCon_SeqCreator
    ''' <summary>
    ''' objuna and objUnAuth are separate instances of the same queue type. FnSetToDB uses objuna in
    ''' the NC/GC, MC delete and R branches, and objUnAuth for the MC fetch and inserts.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_Address
    Dim objBConfg As New CBS_Config
    Dim objTTDepr As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Every FuncGetXMLString call fills this collection, and FnRtnEntColValue reads its ev
    ''' entries: user, menu, branch, language, operation tag and time. FuncSetXMLString writes it
    ''' back into each reply, so a change such as evTaskName reaches the screen.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' _ScrXmlSchema is passed as the schema to every parse and is handed to objBL before its
    ''' validation calls. The ScrXmlSchema property is how a caller supplies it.
    ''' </summary>
    Private _ParentMnuId, _ScrXmlSchema, _ParentXML As String
    Dim strScrChangXML, _ScrXmlCaption, _ParentScrId, strCrtdBy, StrMnuId As String
    Dim strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strchecksum, StrCommitFld, stradd As String
    Dim strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN As String
    ''' <summary>
    ''' strUnqID keys objtxn and is the first argument of each DAL and queue call. strScrMnVal is
    ''' the record key BrId|PrdID|NewAccountID used in the unauthorized queue. strOPRTN holds the
    ''' operation tag that picks the branch.
    ''' </summary>
    Dim strUnqID, Strpurpose, strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode, strconn, strPrdId, StrDispFld, strSellerCode As String
    Dim StrName, StrAccountId, AccountID, StrGuranteePeriod As String
    Dim StrDateofinstall, StrGLHeadId As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim tranmode1, tranmode2 As Boolean
    ''' <summary>
    ''' dsRtn is the working copy of the screen: each entry point parses the request into it, edits
    ''' it, and serializes it for the reply. ds receives the same request in FnAssgnEvToStr, and it
    ''' is the copy FnKeyvaldtn validates.
    ''' </summary>
    Dim dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp As New DataSet
    Dim dsnew, DsObj, dsAddRef, dsAdd, dsDesc As New DataSet
    Dim dssnew, dssupd, dsreturn As New DataSet
    Dim DRW, dradd As DataRow
    ''' <summary>
    ''' Each array has three slots, index 0 to 2. Slot 0 carries a status code and slot 1 carries
    ''' XML. StrRet and strLclRet are fields, so a path that does not set slot 0 returns whatever an
    ''' earlier step left there.
    ''' </summary>
    Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2) As String
    Dim Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' FnAssignToDS writes to this row index when the column already exists. Nothing in this class
    ''' assigns it, so it keeps its default of 0.
    ''' </summary>
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid As String

    ''' <summary>
    ''' Builds the first reply for the screen and opens no connection. The request is parsed twice:
    ''' once through FnAssgnEvToStr into a throwaway DETAIL set, only to fill the class fields, and
    ''' once into dsRtn. The user's branch is then copied into OprBrID, and the method returns "-1"
    ''' with the serialized XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, _
                            Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsDetail As New DataSet
            Dim strReturn(2) As String

            dsDetail.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, dsDetail)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The first table must have a row 0 and an OprBrID column. Otherwise the indexing
            ' throws and the Catch rethrows it.
            dsRtn.Tables(0).Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strReturn(0) = "-1"
            strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strReturn
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' FnSetToDB overwrites _ParentMnuId with evScrId before its MC branch reads it. A value set
    ''' through this property does not survive into that branch.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Parses strXML into DS and ColnEntVar, then copies the ev entries into fields that the rest
    ''' of the class reads. It must run before any step that opens a connection, because strconn and
    ''' strUnqID are set here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String,
     ByRef Coln() As Collection,
     ByRef DS As DataSet)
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
            ' The key joins user, menu and time and then drops every space. For example, "AB" &
            ' "77" & "1 2" becomes "AB7712". FnDeleteFrmDB forms the same join but keeps the
            ' spaces.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes the screen's record according to the operation tag. NC/GC hand it to the DAL and the
    ''' queue, MC queues and modifies, A approves and transfers, and R rejects. Every path first
    ''' reads about thirty fields from row 0 of the request, builds the queue key and opens a
    ''' connection. NC/GC and A fall through to the common return of strLclRet, while MC and R
    ''' return StrRet directly. The Finally block decides commit or rollback from StrCommitFld and
    ''' always closes the connection.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String,
                            ByVal AllowOverride As String) As String()

        Dim strAssetDesc, strassettype, strAssetSubCategory, strHardDiskCapacity, strGuranteePeriod, strcondition, strGuranteeExpDate, strRamCapacity As String
        Dim strprovforDepree, strSpeed, strClookuponClose, strClosuredate As String
        Dim strDateOfInstall, stradd As String
        Dim strDateOfPurchase, strQty, strPriceForQty, strTotalPrice, strInvoiceNo, strInvoiceDate As String
        Dim strSplRmk1, strSplRmk2, strRefAcctID, strTrnCompCod, strvc As String
        Dim strPolicyNo, strDateOfInsurance, strDateOfExpiry, strInsuranceCompanyValue, strInsuranceValue, strPremiumPaid, strOldAcctLink As String
        Dim strServiceProviderValue As String
        Dim DsNewAccountId As String
        Dim StrParentAcctID, StrLogDate, StrtVirtAccID, StrAcctId, strSellerCode As String
        Dim PrdType, StrUnAuthRet As String

        Try
            Dim StrRetSln(2) As String
            Dim DSSl, DsBal, DsBA, DsAccount As New DataSet
            Dim DsRows As String = "0"
            ' "-1" makes the Finally commit and "0" makes it roll back. Setting it here keeps a
            ' value from an earlier call on this instance from leaking in.
            StrCommitFld = "-1"

            ' The first parse, into ds, fills strUnqID, strOPRTN and the other fields. The second
            ' parse, into dsRtn, is what the branches read and return.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Each column read below must exist in row 0 of the first table. A missing column, or
            ' a DBNull converted to String, throws before any connection is opened.
            StrParentAcctID = dsRtn.Tables(0).Rows(0)("BrId")
            StrBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrLogDate = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
            StrtVirtAccID = dsRtn.Tables(0).Rows(0)("AccountID")
            StrAcctId = dsRtn.Tables(0).Rows(0)("TransferBrID")
            DsNewAccountId = dsRtn.Tables(0).Rows(0)("NewAccountID")
            strAssetDesc = dsRtn.Tables(0).Rows(0)("AssetDesc")
            strAssetSubCategory = dsRtn.Tables(0).Rows(0)("AssetSubCategory")
            strHardDiskCapacity = dsRtn.Tables(0).Rows(0)("HardDiskCapacity")
            strRamCapacity = dsRtn.Tables(0).Rows(0)("RamCapacity")
            strSpeed = dsRtn.Tables(0).Rows(0)("Speed")
            strSellerCode = dsRtn.Tables(0).Rows(0)("SellerCode")
            strassettype = dsRtn.Tables(0).Rows(0)("AssetType")
            strDateOfPurchase = dsRtn.Tables(0).Rows(0)("DateOfPurchase")
            strInvoiceNo = dsRtn.Tables(0).Rows(0)("InvoiceNo")
            strInvoiceDate = dsRtn.Tables(0).Rows(0)("InvoiceDate")
            strDateOfInstall = dsRtn.Tables(0).Rows(0)("DateOfInstall")
            strQty = dsRtn.Tables(0).Rows(0)("Qty")
            strPriceForQty = dsRtn.Tables(0).Rows(0)("PriceForQty")
            strTotalPrice = dsRtn.Tables(0).Rows(0)("TotalPrice")
            strServiceProviderValue = dsRtn.Tables(0).Rows(0)("ServiceProvider")
            strGuranteePeriod = dsRtn.Tables(0).Rows(0)("GuranteePeriod")
            strGuranteeExpDate = dsRtn.Tables(0).Rows(0)("GuranteeExpDate")
            strPolicyNo = dsRtn.Tables(0).Rows(0)("PolicyNo")
            strDateOfInsurance = dsRtn.Tables(0).Rows(0)("DateOfInsurance")
            strDateOfExpiry = dsRtn.Tables(0).Rows(0)("DateOfExpiry")
            strInsuranceCompanyValue = dsRtn.Tables(0).Rows(0)("InsuranceCompanyValue")
            strInsuranceValue = dsRtn.Tables(0).Rows(0)("InsuranceValue")
            strPremiumPaid = dsRtn.Tables(0).Rows(0)("PremiumPaid")
            strprovforDepree = dsRtn.Tables(0).Rows(0)("ProvForDepre")
            strClookuponClose = dsRtn.Tables(0).Rows(0)("ClosureMode")
            strClosuredate = dsRtn.Tables(0).Rows(0)("ClosureDate")
            strOldAcctLink = dsRtn.Tables(0).Rows(0)("OldAcctLink")
            strSplRmk1 = dsRtn.Tables(0).Rows(0)("SplRmk1")
            strSplRmk2 = dsRtn.Tables(0).Rows(0)("SplRmk2")
            ' Here _ParentMnuId takes the screen id, and the MC branch later tests whether it is
            ' empty.
            _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            stradd = dsRtn.Tables(0).Rows(0)("AssetDesc")
            ' The request must carry table TBLCONTROLDEF with an HDU_PK_ID value in its first row.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            ' For example, BrId "B2", PrdID "Q7" and NewAccountId "55" give "B2|Q7|55".
            ' FnFetchFrmDB and FnDeleteFrmDB build the same key, so queue entries written here are
            ' found there.
            strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("NewAccountId")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0)("AssetDesc")

            ' The connection opens for every operation tag, including one that matches no branch,
            ' and the Finally closes it.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' NC/GC is the only branch in this method that begins a transaction explicitly.
                ' The other branches commit or roll back on the connection opened above.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                PrdType = "Y"
                ' The DAL receives the raw request XML as well as every field. A slot 0 of "-1" is
                ' treated as success, and slot 1 then becomes strerrmsg.
                strLclRet = objdal.FuncFAM_sConPurchase(strUnqID, StrBrId, strXml, strPrdId, DsNewAccountId,
                                                      strAssetDesc, strAssetSubCategory, strHardDiskCapacity, strRamCapacity, strSpeed,
                                                      strSellerCode, strassettype, strDateOfPurchase, strInvoiceNo, strInvoiceDate,
                                                      strDateOfInstall, strQty, strPriceForQty, strTotalPrice, strGuranteePeriod, strGuranteeExpDate, strServiceProviderValue, strprovforDepree, strClookuponClose, strClosuredate,
                                                      strPolicyNo, strDateOfInsurance, strDateOfExpiry, strInsuranceCompanyValue, strInsuranceValue, strPremiumPaid, strOldAcctLink, strSplRmk1, strSplRmk2,
                                                      AllowOverride, strlang, strcondition, strCrtdBy, strRefAcctID, strOPRTN, StrAcctId)
                ' Any result other than "-1" sets the flag to "0", so the Finally rolls back.
                ' strLclRet(0) keeps the DAL's own code, and that code is returned.
                If Not strLclRet(0) = "-1" Then
                    StrCommitFld = "0"
                Else
                    StrCommitFld = "-1"
                    strerrmsg = strLclRet(1)
                End If
                ' The record is queued for a second user only when the save succeeded.
                ' FnUpdateUnAuth below runs either way, with the same key and screen XML; a queue
                ' write that fails rolls the save back and answers "0" with E001.
                If StrCommitFld = "-1" Then
                    strScrChangXML = objTTDepr.FnDSToXML(dsRtn)
                    StrRetSln = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                    If StrRetSln(0) <> "-1" Then StrCommitFld = "0"
                End If
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                If StrRet(0) <> "-1" Then StrCommitFld = "0"
                ' This changes the reply only when the DAL succeeded but a queue call failed. Slot
                ' 0 becomes "0", and strerrmsg is rebuilt from an empty base, so E001 replaces the
                ' earlier text instead of being appended to it.
                If StrCommitFld = "0" And strLclRet(0) = "-1" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                End If

            ElseIf strOPRTN = "MC" Then

                ' MC updates the unauthorized queue before it calls the DAL modify. Both the queue
                ' calls and the modify run on the connection opened above, and this branch commits
                ' or rolls back itself.
                Dim strxml11 As String
                Dim strparentxml11 As String
                strxml11 = objTDll.FnDSToXML(dsRtn)
                strparentxml11 = objTDll.FnDSToXML(dsRtn)
                If _ParentMnuId <> "" Then

                    ' This menu's queued entries for the key are removed first. The removal
                    ' happens only when _ParentMnuId, that is evScrId, is non-empty.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    ' A fetch result of "0" leads to an insert under the parent menu, and only if
                    ' that insert returns "-1" is a second copy queued under this menu. Any other
                    ' fetch result queues only under this menu.
                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, stradd, strCrtdBy, StrLogDate, strxml11)
                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, stradd, strCrtdBy, StrLogDate, strxml11)
                            If Not strLclRet(0) = "-1" Then
                                StrUnAuthRet = "0"
                            End If
                        Else
                            StrUnAuthRet = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, stradd, strCrtdBy, StrLogDate, strxml11)
                        If Not strLclRet(0) = "-1" Then
                            StrUnAuthRet = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, stradd, strCrtdBy, StrLogDate, strxml11)
                    If Not strLclRet(0) = "-1" Then
                        StrUnAuthRet = "0"
                    End If
                End If

                ' The argument order differs from the NC/GC call; for example, InvoiceNo and
                ' InvoiceDate come before DateOfPurchase. A new field must be placed according to
                ' each DAL signature separately.
                strLclRet = objdal.FuncFAM_sMODUPDPurchase(strUnqID, StrBrId, strPrdId, DsNewAccountId, strAssetDesc, strAssetSubCategory, strHardDiskCapacity, strRamCapacity, strSpeed, strSellerCode, strassettype, strInvoiceNo, strInvoiceDate, strDateOfPurchase, strDateOfInstall, strQty, strPriceForQty, strTotalPrice, strGuranteePeriod, strGuranteeExpDate, strServiceProviderValue, strPolicyNo, strDateOfInsurance, strDateOfExpiry, strInsuranceCompanyValue, strInsuranceValue, strPremiumPaid, strprovforDepree, strClookuponClose, strClosuredate, strOldAcctLink, strSplRmk1, strSplRmk2, strXml, AllowOverride)

                ' Both outcomes set StrRet(0) to "-1". The result shows only in the message code,
                ' P001 or E001, and in whether the branch commits or rolls back.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' The reply serializes dsRtn as received. Nothing is read back from the database
                ' after the modify.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then

                Dim StrErr As String
                Dim objuna1 As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
                Dim ds1 As New DataSet
                Dim objDraft1 As New WELNONOFRW.FRW.TTDeveloper.StrManip
                Dim strScrchngxml As String
                Dim strAppvRet() As String
                Dim msg_str As String
                strScrchngxml = objTDll.FnDSToXML(dsRtn)
                ' FnApprove takes the queue key together with the approver's user and time. Its
                ' slot 0 picks one of the paths below.
                strAppvRet = objuna1.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)

                ' The record is transferred only when FnApprove approves it ("1").
                If strAppvRet(0) = "1" Then
                    ' The unwrap is nested: slot 1 is XML whose first table's first cell holds
                    ' another XML document, the screen data stored when it was queued. That inner
                    ' document becomes dsRtn.
                    ds1 = objTDll.FnXMLToDS(objTDll.FnXMLToDS(strAppvRet(1), "").Tables(0).Rows(0)(0), "")
                    dsRtn = ds1.Copy()
                    ' Only strXml carries the approved copy into the transfer. The other string
                    ' arguments were read from the request before the swap.
                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    strLclRet = objdal.FuncFAM_sPurchaseAPP_transfer(strUnqID, strXml, StrtVirtAccID, StrBrId, StrAcctId, strPrdId, DsNewAccountId,
                                                                     strSellerCode, strassettype, strInvoiceNo, strDateOfPurchase, strDateOfInstall, strQty, strPriceForQty, strTotalPrice,
                                                                     strGuranteePeriod, strGuranteeExpDate, strServiceProviderValue, strprovforDepree, strClookuponClose, strClosuredate,
                                                                     strSplRmk1, strSplRmk2, AllowOverride, strTrnCompCod, strvc, strOPRTN, "")


                    ' On a "-1" from the transfer, the queue entries for the key are removed, P003
                    ' is appended and the transaction is committed. Any other result appends E001
                    ' and rolls back.
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna1.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If

                Else
                    ' Codes 2 to 5 each select a message id. Any other code leaves msg_str as
                    ' Nothing, and the append still runs with it. The branch then reaches the
                    ' common return below.
                    If strAppvRet(0) = "2" Then
                        msg_str = "P014"
                    ElseIf strAppvRet(0) = "3" Then
                        msg_str = "P007"
                    ElseIf strAppvRet(0) = "4" Then
                        msg_str = "V040"
                    ElseIf strAppvRet(0) = "5" Then
                        msg_str = "P008"
                    End If
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, msg_str, "Process", objDraft1.FNReadResource(msg_str, strlang, "MSG"), "")
                End If
            End If
            ' R is tested in its own If after the chain, but strOPRTN holds one tag, so at most
            ' one of them runs. Here a "-1" from the DAL leads to E001 and rollback. Any other
            ' result removes the queue entries, appends P004 and commits.
            If strOPRTN = "R" Then

                Dim strstr As String
                strstr = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FuncFAM_sPurchaseAPP_RejectTransferAC(strUnqID, strXml, StrtVirtAccID, StrBrId, StrAcctId, strPrdId, DsNewAccountId,
                                                                     strSellerCode, strassettype, strInvoiceNo, strDateOfPurchase, strDateOfInstall, strQty, strPriceForQty, strTotalPrice,
                                                                     strGuranteePeriod, strGuranteeExpDate, strServiceProviderValue, strprovforDepree, strClookuponClose, strClosuredate,
                                                                     strSplRmk1, strSplRmk2, AllowOverride, strTrnCompCod, strvc, strOPRTN, "")
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                ' R returns directly. The Finally still commits, because StrCommitFld stays "-1",
                ' and then closes the connection.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If

            ' NC/GC and A reach this point, as does an unmatched tag. strLclRet(0) keeps the last
            ' status assigned to it, and slot 1 is replaced by the serialized reply.
            strScrChangXML = objTDll.FnDSToXML(dsRtn)
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            ' The flag is set to "0" before the rethrow so that the Finally rolls back instead of
            ' committing work done before the error.
            StrCommitFld = "0"
            Throw
        Finally
            ' StrCommitFld starts at -1 and only the NC/GC branch or an exception sets it to 0. For
            ' every other operation this block calls commit again after the branch's own commit or
            ' rollback, then always closes the connection.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Asks the DAL whether child records block approval, taking the branch from TBLCONTROL and the
    ''' product and account from CUS_tShrAcctMst in ds. The results reach the caller through the
    ''' ByRef strLclRet array, not through the return value.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, _
                                           ByVal ds As DataSet, _
                                           ByRef strLclRet() As String) As String()
        Dim dsResult As DataSet
        Dim i As Integer
        Dim intRowCount As Integer
        Dim StrAcctId As String
        Dim strBussinessDt As String
        Dim strRetArry() As String
        Dim strMsgText As String
        Try
            strRetArry = New String(2) {}
            ' evBusnsDt is read from ColnEntVar as the previous parse left it. This method parses
            ' nothing itself, so it depends on an earlier call that did.
            strBussinessDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("TBLCONTROL").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            StrAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            strRetArry = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, StrAcctId, strBussinessDt)

            ' A caller that already failed with "0" passes its message in slot 1. That message
            ' becomes the base the loop appends to.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dsResult = New DataSet
            ' Only a "0" from the DAL check produces rows to report. Any other value leaves
            ' strLclRet untouched.
            If strRetArry(0) = "0" Then
                dsResult = objTDll.FnXMLToDS(strRetArry(1), "")
                intRowCount = dsResult.Tables(0).Rows.Count - 1
                ' For each row, the text for ERRORNO is looked up in strlang, VALUE is substituted
                ' into its parameter, and the result is appended. Slots 0 and 1 are rewritten on
                ' every row, so with two rows strerrmsg ends holding both entries and slot 0 is
                ' "0".
                For i = 0 To intRowCount
                    strLclRet(0) = strRetArry(0)
                    strerrmsg1 = objTDll.FNReadResource(CType(dsResult.Tables(0).Rows(i).Item("ERRORNO"), String), strlang, "MSG")
                    strMsgText = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(CType(dsResult.Tables(0).Rows(i).Item("VALUE"), String), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CType(dsResult.Tables(0).Rows(i).Item("ERRORNO"), String), "ERROR", strMsgText, "")
                    strLclRet(1) = strerrmsg

                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data into the screen by operation tag: M and V read an existing record, N prefills a
    ''' new one from an existing account, and U restores a queued copy. The connection is opened
    ''' without a transaction, and the Finally closes it. Each path serializes dsRtn with ColnEntVar
    ''' as slot 1.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String,
                           Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strtblhdng, strppcbp, strAdd, StrTrnsBrId As String
        Dim intRowCount As Integer
        Try
            ' This parse sets strUnqID, strconn and strOPRTN, which the connection call and the
            ' branch test below need.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
            StrAccountId = dsRtn.Tables(0).Rows(0)("AccountID")
            strAdd = dsRtn.Tables(0).Rows(0)("NewAccountID")
            StrTrnsBrId = dsRtn.Tables(0).Rows(0)("TransferBrID")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The key BrId|PrdID|NewAccountID, as FnSetToDB queues it, for example "01|P5|1002".
            strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("NewAccountID")

            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0)("AssetDesc")
            ' No transaction is begun here. The early exits in M and V still call commit on this
            ' connection before they return.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' A blank NewAccountID stops M before the DAL call, with a P020 message written
                ' inline. The reply goes out in strLclRet rather than StrRet.
                If strAdd = "" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Select NewAccount ID</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    Return strLclRet
                End If
                ' The DAL reply must contain a table named "table" with at least one row, or the
                ' copies below throw.
                StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, strAdd, AllowOverride)
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                ' With IsNewDataRow True, each call appends one TBLOMTASK row with enable n,
                ' visible y and readonly y, so these sixteen controls show but are locked. dsRtn
                ' must already hold TBLOMTASK with its columns.
                FnTaskGroup(dsRtn, "TXTAssetDesc", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTAssetSubCategory", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTHardDiskCapacity", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTRamCapacity", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTSpeed", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTSellerCode", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTInvoiceNo", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTQty", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTPriceForQty", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTTotalPrice", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTServiceProvider", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTGuranteePeriod", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TTDDateOfPurchase_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TTDInvoiceDate_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TTDDateOfInstall_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TTDGuranteeExpDate_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                ' M copies 29 values into the first table. The screen column InsuranceCompanyValue
                ' comes from the source column InsuCompaValue.
                dsRtn.Tables(0).Rows(0)("AssetDesc") = dsAdd.Tables("table").Rows(0).Item("AssetDesc")
                dsRtn.Tables(0).Rows(0)("AssetSubCategory") = dsAdd.Tables("table").Rows(0).Item("AssetSubCategory")
                dsRtn.Tables(0).Rows(0)("HardDiskCapacity") = dsAdd.Tables("table").Rows(0).Item("HardDiskCapacity")
                dsRtn.Tables(0).Rows(0)("RamCapacity") = dsAdd.Tables("table").Rows(0).Item("RamCapacity")
                dsRtn.Tables(0).Rows(0)("Speed") = dsAdd.Tables("table").Rows(0).Item("Speed")
                dsRtn.Tables(0).Rows(0)("SellerCode") = dsAdd.Tables("table").Rows(0).Item("SellerCode")
                dsRtn.Tables(0).Rows(0)("AssetType") = dsAdd.Tables("table").Rows(0).Item("AssetType")
                dsRtn.Tables(0).Rows(0)("InvoiceNo") = dsAdd.Tables("table").Rows(0).Item("InvoiceNo")
                dsRtn.Tables(0).Rows(0)("InvoiceDate") = dsAdd.Tables("table").Rows(0).Item("InvoiceDate")
                dsRtn.Tables(0).Rows(0)("DateOfPurchase") = dsAdd.Tables("table").Rows(0).Item("DateOfPurchase")
                dsRtn.Tables(0).Rows(0)("DateOfInstall") = dsAdd.Tables("table").Rows(0).Item("DateOfInstall")
                dsRtn.Tables(0).Rows(0)("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                dsRtn.Tables(0).Rows(0)("PriceForQty") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                dsRtn.Tables(0).Rows(0)("TotalPrice") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")
                dsRtn.Tables(0).Rows(0)("GuranteePeriod") = dsAdd.Tables("table").Rows(0).Item("GuranteePeriod")
                dsRtn.Tables(0).Rows(0)("GuranteeExpDate") = dsAdd.Tables("table").Rows(0).Item("GuranteeExpDate")
                dsRtn.Tables(0).Rows(0)("ServiceProvider") = dsAdd.Tables("table").Rows(0).Item("ServiceProvider")
                dsRtn.Tables(0).Rows(0)("ProvForDepre") = dsAdd.Tables("table").Rows(0).Item("ProvForDepre")
                dsRtn.Tables(0).Rows(0)("PolicyNo") = dsAdd.Tables("table").Rows(0).Item("PolicyNo")
                dsRtn.Tables(0).Rows(0)("DateOfInsurance") = dsAdd.Tables("table").Rows(0).Item("DateOfInsurance")
                dsRtn.Tables(0).Rows(0)("DateOfExpiry") = dsAdd.Tables("table").Rows(0).Item("DateOfExpiry")
                dsRtn.Tables(0).Rows(0)("InsuranceCompanyValue") = dsAdd.Tables("table").Rows(0).Item("InsuCompaValue")
                dsRtn.Tables(0).Rows(0)("InsuranceValue") = dsAdd.Tables("table").Rows(0).Item("InsuranceValue")
                dsRtn.Tables(0).Rows(0)("PremiumPaid") = dsAdd.Tables("table").Rows(0).Item("PremiumPaid")
                dsRtn.Tables(0).Rows(0)("ClosureMode") = dsAdd.Tables("table").Rows(0).Item("ClosureMode")
                dsRtn.Tables(0).Rows(0)("ClosureDate") = dsAdd.Tables("table").Rows(0).Item("ClosureDate")
                dsRtn.Tables(0).Rows(0)("OldAcctLink") = dsAdd.Tables("table").Rows(0).Item("OldAcctLink")
                dsRtn.Tables(0).Rows(0)("SplRmk1") = dsAdd.Tables("table").Rows(0).Item("SplRmk1")
                dsRtn.Tables(0).Rows(0)("SplRmk2") = dsAdd.Tables("table").Rows(0).Item("SplRmk2")

                StrRet(0) = "-1"

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
                ' The new id comes from FnGetAutoNum, with the product id as the sequence purpose
                ' and TransferBrID as the location. The details are then loaded from the existing
                ' AccountID.
                dsRtn.Tables(0).Rows(0)("NewAccountID") = FnGetAutoNum(strUnqID, strPrdId, StrTrnsBrId)
                StrRet = objdal.FuncFAM_sSelRenewalDetails(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                ' N copies the same fields as M except OldAcctLink, which keeps the value the
                ' request sent. The task rows are added after the copy here, but they touch a
                ' different table, so the order makes no difference.
                dsRtn.Tables(0).Rows(0)("AssetDesc") = dsAdd.Tables("table").Rows(0).Item("AssetDesc")
                dsRtn.Tables(0).Rows(0)("AssetSubCategory") = dsAdd.Tables("table").Rows(0).Item("AssetSubCategory")
                dsRtn.Tables(0).Rows(0)("HardDiskCapacity") = dsAdd.Tables("table").Rows(0).Item("HardDiskCapacity")
                dsRtn.Tables(0).Rows(0)("RamCapacity") = dsAdd.Tables("table").Rows(0).Item("RamCapacity")
                dsRtn.Tables(0).Rows(0)("Speed") = dsAdd.Tables("table").Rows(0).Item("Speed")
                dsRtn.Tables(0).Rows(0)("SellerCode") = dsAdd.Tables("table").Rows(0).Item("SellerCode")
                dsRtn.Tables(0).Rows(0)("AssetType") = dsAdd.Tables("table").Rows(0).Item("AssetType")
                dsRtn.Tables(0).Rows(0)("InvoiceNo") = dsAdd.Tables("table").Rows(0).Item("InvoiceNo")
                dsRtn.Tables(0).Rows(0)("InvoiceDate") = dsAdd.Tables("table").Rows(0).Item("InvoiceDate")
                dsRtn.Tables(0).Rows(0)("DateOfPurchase") = dsAdd.Tables("table").Rows(0).Item("DateOfPurchase")
                dsRtn.Tables(0).Rows(0)("DateOfInstall") = dsAdd.Tables("table").Rows(0).Item("DateOfInstall")
                dsRtn.Tables(0).Rows(0)("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                dsRtn.Tables(0).Rows(0)("PriceForQty") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                dsRtn.Tables(0).Rows(0)("TotalPrice") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")
                dsRtn.Tables(0).Rows(0)("GuranteePeriod") = dsAdd.Tables("table").Rows(0).Item("GuranteePeriod")
                dsRtn.Tables(0).Rows(0)("GuranteeExpDate") = dsAdd.Tables("table").Rows(0).Item("GuranteeExpDate")
                dsRtn.Tables(0).Rows(0)("ServiceProvider") = dsAdd.Tables("table").Rows(0).Item("ServiceProvider")
                dsRtn.Tables(0).Rows(0)("ProvForDepre") = dsAdd.Tables("table").Rows(0).Item("ProvForDepre")
                dsRtn.Tables(0).Rows(0)("PolicyNo") = dsAdd.Tables("table").Rows(0).Item("PolicyNo")
                dsRtn.Tables(0).Rows(0)("DateOfInsurance") = dsAdd.Tables("table").Rows(0).Item("DateOfInsurance")
                dsRtn.Tables(0).Rows(0)("DateOfExpiry") = dsAdd.Tables("table").Rows(0).Item("DateOfExpiry")
                dsRtn.Tables(0).Rows(0)("InsuranceCompanyValue") = dsAdd.Tables("table").Rows(0).Item("InsuCompaValue")
                dsRtn.Tables(0).Rows(0)("InsuranceValue") = dsAdd.Tables("table").Rows(0).Item("InsuranceValue")
                dsRtn.Tables(0).Rows(0)("PremiumPaid") = dsAdd.Tables("table").Rows(0).Item("PremiumPaid")
                dsRtn.Tables(0).Rows(0)("ClosureMode") = dsAdd.Tables("table").Rows(0).Item("ClosureMode")
                dsRtn.Tables(0).Rows(0)("ClosureDate") = dsAdd.Tables("table").Rows(0).Item("ClosureDate")
                dsRtn.Tables(0).Rows(0)("SplRmk1") = dsAdd.Tables("table").Rows(0).Item("SplRmk1")
                dsRtn.Tables(0).Rows(0)("SplRmk2") = dsAdd.Tables("table").Rows(0).Item("SplRmk2")
                FnTaskGroup(dsRtn, "TXTAssetDesc", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTAssetSubCategory", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTHardDiskCapacity", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTRamCapacity", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTSpeed", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTSellerCode", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTInvoiceNo", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTQty", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTPriceForQty", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTTotalPrice", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTServiceProvider", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TXTGuranteePeriod", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TTDDateOfPurchase_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TTDInvoiceDate_TEXT", "n", "y", "y", "n", "n", Nothing, True)

                FnTaskGroup(dsRtn, "TTDDateOfInstall_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(dsRtn, "TTDGuranteeExpDate_TEXT", "n", "y", "y", "n", "n", Nothing, True)

                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' The queued copy is fetched by the primary-key id from TBLCONTROLDEF, not by the
                ' BrId|PrdID|NewAccountID key.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                ' This is the same nested unwrap as approval: the first cell of the outer reply
                ' holds the stored screen XML, which replaces dsRtn.
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                ' Writing the request's HDU_PK_ID back onto the restored copy makes the reply
                ' carry the key used for this lookup.
                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID


                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrBrId, "N", "N")
                Dim dscust As New DataSet
                StrRet(0) = "-1"
            ElseIf strOPRTN = "V" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Key validation runs on ds, the copy from FnAssgnEvToStr. A result of "0" returns
                ' its answer unchanged, "-1" continues, and any other value ends in P019.
                Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                If Ret(0) = "0" Then
                    StrRet(0) = Ret(0)
                    StrRet(1) = Ret(1)
                    Return StrRet
                ElseIf Ret(0) = "-1" Then
                    ' A "0" from the existence check is answered with status "1", a third code
                    ' distinct from "-1" and "0". The checker's message goes out as slot 1.
                    strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        StrRet(1) = strLclRet(1)
                        StrRet(0) = "1"
                        Return StrRet
                    End If
                    If strAdd = "" Then
                        StrRet(0) = "0"
                        strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Select NewAccount ID</MSGVALUE></Process></ERRMSG>"
                        objtxn.FuncCommitTransaction(strUnqID)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet
                    End If
                    StrRet = objdal.FuncFAM_sSELPurchase(strUnqID, StrBrId, strPrdId, strAdd, AllowOverride)
                    DsSel = New DataSet
                    DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                    ' An AcctStat of "O" blocks viewing. The inline P020 message is returned after
                    ' a commit call.
                    If DsSel.Tables(0).Rows(0)("AcctStat") = "O" Then
                        StrRet(0) = "0"
                        strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UNApproved records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"
                        objtxn.FuncCommitTransaction(strUnqID)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrRet

                    End If

                    ' V writes into TBLCONTROL by name, while M and N write to Tables(0). Both
                    ' reach the same table only when TBLCONTROL is the first table.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetDesc") = DsSel.Tables(0).Rows(0)("AssetDesc")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetSubCategory") = DsSel.Tables(0).Rows(0)("AssetSubCategory")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("HardDiskCapacity") = DsSel.Tables(0).Rows(0)("HardDiskCapacity")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("RamCapacity") = DsSel.Tables(0).Rows(0)("RamCapacity")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Speed") = DsSel.Tables(0).Rows(0)("Speed")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("SellerCode") = DsSel.Tables(0).Rows(0)("SellerCode")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetType") = DsSel.Tables(0).Rows(0)("AssetType")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceNo") = DsSel.Tables(0).Rows(0)("InvoiceNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("InvoiceDate") = DsSel.Tables(0).Rows(0)("InvoiceDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfPurchase") = DsSel.Tables(0).Rows(0)("DateOfPurchase")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfInstall") = DsSel.Tables(0).Rows(0)("DateOfInstall")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Qty") = DsSel.Tables(0).Rows(0)("Qty")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PriceForQty") = DsSel.Tables(0).Rows(0)("PriceForQty")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalPrice") = DsSel.Tables(0).Rows(0)("TotalPrice")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("GuranteePeriod") = DsSel.Tables(0).Rows(0)("GuranteePeriod")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("GuranteeExpDate") = DsSel.Tables(0).Rows(0)("GuranteeExpDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ServiceProvider") = DsSel.Tables(0).Rows(0)("ServiceProvider")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ProvForDepre") = DsSel.Tables(0).Rows(0)("ProvForDepre")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PolicyNo") = DsSel.Tables(0).Rows(0)("PolicyNo")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfInsurance") = DsSel.Tables(0).Rows(0)("DateOfInsurance")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfExpiry") = DsSel.Tables(0).Rows(0)("DateOfExpiry")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("InsuranceCompanyValue") = DsSel.Tables(0).Rows(0)("InsuCompaValue")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("InsuranceValue") = DsSel.Tables(0).Rows(0)("InsuranceValue")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PremiumPaid") = DsSel.Tables(0).Rows(0)("PremiumPaid")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ClosureMode") = DsSel.Tables(0).Rows(0)("ClosureMode")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ClosureDate") = DsSel.Tables(0).Rows(0)("ClosureDate")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("OldAcctLink") = DsSel.Tables(0).Rows(0)("OldAcctLink")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("SplRmk1") = DsSel.Tables(0).Rows(0)("SplRmk1")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("SplRmk2") = DsSel.Tables(0).Rows(0)("SplRmk2")

                    StrRet(0) = "-1"
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                End If
            End If

            ' Setting evTaskName before serialization puts ChkLstBoxLoad into every reply that
            ' reaches this point. The early returns above skip it.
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
    ''' Deletes a purchase record unless it is already approved, then removes its queue entries.
    ''' Unlike the other entry points, it reads the ev values itself instead of calling
    ''' FnAssgnEvToStr. The connection is closed in the Finally block.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String,
                                Optional ByVal AllowOverride As Boolean = False) As String()

        Dim StrDelRet() As String
        Dim StrAcctId, StrLogDt, StrappAcctId, stradd As String
        Dim StrDbTble, strtblhdng, strppcbp As String
        Try
            StrDelRet = New String(2) {}
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            StrLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' The key joins user, menu and time without removing spaces. For example, "AB" & "77"
            ' & "1 2" gives "AB771 2".
            strUnqID = strUsrID & StrMnuId & strLogDtTime
            strconn = objBConfg.GetCnStr
            ' stradd is the same BrId|PrdID|NewAccountID key that FnSetToDB queues under.
            ' FnDelUnAuthRecs uses it below.
            stradd = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("PrdID") + "|" + dsRtn.Tables(0).Rows(0)("NewAccountID")

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            StrDbTble = "INT_tAcctMst"
            StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
            StrAccountId = dsRtn.Tables(0).Rows(0)("NewAccountID")
            ' The account passed here is NewAccountID, and the lookup's "Approve" column decides
            ' whether deletion may go ahead.
            StrDelRet = objdal.FuncFAM_sSELPurchase1(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
            DsSel = New DataSet
            DsSel = objTDll.FnXMLToDS(StrDelRet(1), "")
            ' A value of "Y" refuses the delete with an inline P020 message after a commit call.
            ' Any other value, including "N", continues.
            If DsSel.Tables(0).Rows(0)("Approve") = "Y" Then
                StrDelRet(0) = "0"
                strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"
                objtxn.FuncCommitTransaction(strUnqID)
                StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                StrDelRet(0) = "0"
                Return StrDelRet
            End If

            ' A "-1" from the vendor delete appends E001 and rolls back. Any other result removes
            ' the queue entries, appends P002 and commits. StrDelRet(0) is "-1" in both cases.
            strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, strPrdId, StrAccountId)

            If strLclRet(0) = "-1" Then
                StrDelRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)
            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, stradd, strlang)
                StrDelRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrDelRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Looks up descriptions for the branch and seller code in StrBrId and strSellerCode. When the
    ''' lookup returns "-1", it writes the branch name and seller code into display columns.
    ''' </summary>
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try

            Dim dsDesc As New DataSet
            Dim StrRet() As String
            StrRet = objdal.FnGetDesc(strUnqID, StrBrId, strSellerCode)
            If StrRet(0) = "-1" Then
                dsDesc = objTheDll.FnXMLToDS(StrRet(1), "")
                ' Only DBrID is checked. When it is present, DSellerCode is taken to be present as
                ' well and is not added.
                If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                    ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                End If

                ' The values go to row 0 of LON_tInstEnt, which is not the table that received the
                ' columns above. That table needs DBrID and DSellerCode columns and a first row.
                ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsDesc.Tables(0).Rows(0)("BrName")
                ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsDesc.Tables(0).Rows(0)("SellerCode")

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim icoln_parprd, icoln_parval As New Collection
            Dim dsREsult As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' If CUS_tShrAcctMst has no PrdID column, strPrdId keeps whatever the field
                ' already held, and that value is still added below.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        ' A null PrdID and an empty table both fall back to "Manual". For example,
                        ' zero rows send "Manual" as @P_PrdID.
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = CType(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID"), String)
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                icoln_parprd.Add("@P_PrdID")
                icoln_parval.Add(strPrdId)

            End If
            ' FuncInitComp runs before each list query. The query runs on the connection opened
            ' under strUnqID.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, icoln_parval, icoln_parprd)
            Dim strXMLResult As String = objTDll.FnDSToXML(DsObj)
            Return strXMLResult
        Catch ex As Exception

            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''Calling from WinIndex on UI event'''''''''''''''''
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        ' Recomputes the guarantee expiry date from the install date and the guarantee period on
        ' each call, then returns the screen with the new GuranteeExpDate.
        Try

            Dim StrUIRet(2) As String
            Dim dsEvt As New DataSet
            Dim dst As DataSet
            ' The DAL result at FnGetDescFld1 replaces this array, so slot 0 of the reply is the
            ' DAL's code.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrDateofinstall = dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfInstall")
            StrGuranteePeriod = dsRtn.Tables("TBLCONTROL").Rows(0).Item("GuranteePeriod")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            strLclRet = objdal.FnGetDescFld1(strUnqID, StrDateofinstall, StrGuranteePeriod)
            dst = objTDll.FnXMLToDS(strLclRet(1), "")
            ' The DAL reply must have a first table with a row and a GuranteeExpDate column. The
            ' value overwrites whatever the screen sent.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("GuranteeExpDate") = dst.Tables(0).Rows(0)("GuranteeExpDate")
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Sets enable, visible, readonly and row-hide flags for seventeen controls through
    ''' FnTaskGroup. strmode "U" or "H" means read-only, and strCons "I" keeps the controls on
    ''' screen while any other value hides their rows. The DataSet is changed in place.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim Flag As Boolean
            Flag = False
            If strmode = "U" Then
                strmode = "ReadOnly"
            ElseIf strmode = "H" Then
                strmode = "ReadOnly"
            ElseIf strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            ' Four patterns are possible. Editable with "I" gives enable y and visible y. Editable
            ' otherwise gives hidden with ROWHIDE y. Read-only with "I" gives visible, locked.
            ' Read-only otherwise gives hidden and locked with ROWHIDE y.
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
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK and sets member-detail controls by customer type. "Mem" shows them,
    ''' either editable or locked depending on strmode, "NonMem" hides them, and any other type
    ''' leaves only the blank reset row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim Flag As Boolean
            Dim dc As DataColumnCollection
            Dim dr As DataRow
            Dim strMemDet As String
            Flag = False
            ' Tables.Remove throws if ds has no TBLOMTASK, so the caller must supply one. The
            ' table is recreated with a single blank row before its columns are added.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' Because FnTaskGroup appends with IsNewDataRow True, this blank row stays at index 0.
            ' The first call sees Count 1, sets n = 0 + 1 = 1, adds a row and writes row 1.
            dr = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            dc = ds.Tables("TBLOMTASK").Columns
            With dc
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With
            strMemDet = ""
            If strCusType = "Mem" Then
                strMemDet = "ShowMemDet"

            ElseIf strCusType = "NonMem" Then
                strMemDet = "HideMemDet"


            Else
                strMemDet = ""
            End If
            ' "U" and "H" both become ReadOnly, and that only affects the "Mem" path.
            If strmode = "U" Then

                strmode = "ReadOnly"
            ElseIf strmode = "H" Then
                strmode = "ReadOnly"

            End If
            If strMemDet = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)
                    ' When WhetherRepatriate is "Yes", the six repatriation and constituent
                    ' controls are shown. Any other value hides them with ROWHIDE y. Row 0 of
                    ' CUS_tShrAcctMst must exist.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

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
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    End If
                End If
            ElseIf strMemDet = "HideMemDet" Then

                ' For "NonMem", eleven controls are hidden with ROWHIDE y, whatever the value of
                ' strmode.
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
            Throw
        End Try
    End Function
    ''' <summary>
    ''' This is the schema string that every parse in the class uses and that FnFetchFrmDB forwards
    ''' to objBL. It has to be set before the entry points are called.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the next sequence number for Purpose as text. If the sequence has no current value
    ''' yet, it is initialized first with the fixed arguments shown.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try

            Dim StrRet, StRet As String
            With objseq

                StrRet = .GetCurrentValue(strUnqID, Purpose, "")
                ' An empty current value is the only case that initializes the sequence. The
                ' prefix and suffix are used only on that first call, and strlocation only on
                ' later calls.
                If StrRet = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    StRet = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    ' The reply is XML, and the number is read from the Value column of its first
                    ' row. Assigning to the function name sets the return value.
                    FnSeqNoGen = objTDll.FnXMLToDS(StRet, "").Tables(0).Rows(0)("Value")
                Else

                    StRet = .GetNextValue(strUnqID, Purpose, strlocation)
                    FnSeqNoGen = objTDll.FnXMLToDS(StRet, "").Tables(0).Rows(0)("Value")

                End If
            End With
        Catch ex As Exception

            Throw
        End Try
    End Function
    ''' <summary>
    ''' Writes one TBLOMTASK row describing a control: its id, its five y/n flags and an optional
    ''' focus target. dsTask must already hold TBLOMTASK with the columns that FntaskMember creates.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim n As Integer
            ' Without IsNewDataRow the last existing row is overwritten, so the table needs at
            ' least one row. With it, n = Count, and a row is added. For example, with Count 3, n
            ' is 3 and the new fourth row is written.
            n = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow Then
                n = n + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= n Then
                    Dim dr As DataRow
                    dr = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(n).Item("CTLID") = CtlID
            ' An omitted Char is Nothing, which is ChrW(0). Omitted flags are therefore stored as
            ' "" and not as "n".
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(n).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(n).Item("ENABLE") = ""
            End If
            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(n).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(n).Item("VISIBLE") = ""
            End If
            If yRnReadOnly <> Nothing Then

                dsTask.Tables("TBLOMTASK").Rows(n).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(n).Item("READONLY") = ""
            End If
            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(n).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(n).Item("ROWHIDE") = ""
            End If
            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(n).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(n).Item("CLEARCTL") = ""
            End If
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(n).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(n).Item("FOCUSTOCTRL") = ""
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next value for the purpose and branch, then reports that value back through
    ''' SetNextValue. If that call answers with Changed other than "0", its Value is returned
    ''' instead.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try
            Dim dsOut, ds1 As New DataSet
            Dim StrAutoNum As String
            With objseq
                dsOut = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                ' When the reply has no table or no row, the function ends without Return and so
                ' gives Nothing.
                If dsOut.Tables.Count > 0 Then
                    If dsOut.Tables(0).Rows.Count > 0 Then
                        StrAutoNum = dsOut.Tables(0).Rows(0).Item("Value")
                        ds1 = objTDll.FnXMLToDS(.SetNextValue(strUnqID, StrAutoNum, strPurpose, "", strBrID), "")
                        If ds1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            StrAutoNum = ds1.Tables(0).Rows(0).Item("Value")
                        End If
                        Return StrAutoNum
                    End If
                End If

            End With
        Catch ex As Exception

            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reads the next sequence value for the purpose and transfer branch. Unlike FnSetAutoNum it
    ''' makes no SetNextValue call. FnFetchFrmDB's N path uses it to fill NewAccountID.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strTransferBrId As String)
        Try
            Dim dsOut, ds1 As New DataSet
            Dim StrAutoNum As String
            With objseq

                dsOut = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strTransferBrId), "")

                ' The reply must have at least one table, because Tables(0) is not checked first.
                ' With no rows, the function returns Nothing.
                If dsOut.Tables(0).Rows.Count > 0 Then
                    StrAutoNum = dsOut.Tables(0).Rows(0).Item("Value")
                    Return StrAutoNum
                End If


            End With
        Catch ex As Exception

            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of an XML set and returns it in
    ''' attribute format. The values depend on the operation tag and on whether the menu needs
    ''' approval. CRTDBY and CRTDDT are added for every tag.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim ds As DataSet
        Try
            ds = New DataSet
            Dim StrRet() As String
            Dim strAppDS As String
            Dim dt1 As New DataTable
            StrRet = New String(2) {}

            ds = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' A "0" from FnChkApprv records an automatic approval with approver "Auto". Any
                ' other result marks the record pending, with SENDTOEDIT set to Y.
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these "" entries only create the
                    ' columns, leaving any new column's rows empty.
                    FnAssignToDS(ds, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            ElseIf Oprtn = "MC" Then
                FnAssignToDS(ds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(ds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                ' In both A outcomes APPROVE becomes Y. Only the "0" path also records "Auto" and
                ' the date as the approver.
                StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                If StrRet(0) = "0" Then
                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")
                End If

                'Approve
                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")
            End If
            FnAssignToDS(ds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(ds, "CRTDDT", AccessdDt, "ITEMDET")
            strAppDS = objTDll.FnXMLInAttrFrmt(ds)
            Return strAppDS
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Sets one column to ItmVal. A new column is filled on every row, while an existing column is
    ''' written only on row inti. An empty ItmVal never writes, so such calls only ensure the column
    ''' exists.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intRow As Integer
        Try
            ' TblNumber is a String, so Tables(TblNumber) looks the table up by name. The default
            ' "0" finds a table named "0", not the first table.
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not ItmVal = "" Then

                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds a String column and sets it on row 0. The column must not exist yet, because adding a
    ''' duplicate name throws, and row 0 must be present.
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
    ''' Ensures the column exists and then writes the value on every row. This differs from
    ''' FnAssignToDS, which writes only row inti when the column already exists. As there, an empty
    ''' value writes nothing and the table name is looked up as a String.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim intRowCounter As Integer
        Dim blnColExists As Boolean = False
        Try
            ' The scan compares column names with VB string equality and stops at the first match.
            For intRowCounter = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intRowCounter).ColumnName = strItmName Then
                    blnColExists = True
                    Exit For
                End If
            Next
            If Not blnColExists Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            ' Zero rows leave the new column in place with nothing written.
            For intRowCounter = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then
                    DSet.Tables(StrTblNum).Rows(intRowCounter).Item(strItmName) = strItmVal.ToString
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

End Class
End Namespace
