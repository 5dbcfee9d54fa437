' Serves one AMC master screen. Each public entry point receives the screen XML, parses it into
' the entity-variable collection ColnEntVar and the dataset dsRtn, and branches on the operation
' tag read from evOprtnTag. FnSetToDB saves a create, modify, approve, draft or R operation,
' FnFetchFrmDB loads a record, draft or queued change for display, and FnDeleteFrmDB removes one;
' smaller helpers fill list boxes, set control states, draw sequence numbers and stamp columns.
' State moves through class fields: FnAssgnEvToStr copies the event values into fields such as
' strUnqID, strconn, strlang and StrMnuId, so it has to run before a connection is opened, and
' later calls on the same instance see values left by earlier ones. objtxn holds the connection
' and transaction named by strUnqID, and each entry point that opens one closes it in its Finally
' block.
Imports System.Xml
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.OM_CustInfo
Imports WELNONO.DAL_Reports
Imports WELNONO.OM_Reports
Imports WELNONO.BRValidation
Namespace OM_CustInfo
Public Class OM_AMCMaster

#Region " Objects Created "

    ''' <summary>
    ''' Supplies the connection string through GetCnStr for FnAssgnEvToStr. FnSetDraft,
    ''' FnDeleteFrmDB and FnCallFrmUIEvent read it from objBConfg, which is another instance of the
    ''' same type.
    ''' </summary>
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config

    'business
    Dim objBL As New WELNONO.BL_CustInfo.clsBL_AMCSERVIVE

    ''' <summary>
    ''' Draft store. FnSetDraft inserts or updates drafts, FnFetchFrmDB reads one back for tag G,
    ''' and FnSetToDB deletes it after a GC save.
    ''' </summary>
    Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft

    ''' <summary>
    ''' Data-access object for the record itself. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB route
    ''' their create, modify, approve, select and delete calls through it, each passing strUnqID,
    ''' the same key used to open the connection.
    ''' </summary>
    Dim objdal As New DAL_CustInfo.ClsDAL_AMCMaster
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO

    ''' <summary>
    ''' objTDll and objTheDll are two instances of the same helper type. Both are used to convert
    ''' between DataSet and XML and to read message text by code and language.
    ''' </summary>
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    ''' <summary>
    ''' Parses screen XML into ColnEntVar and a dataset (FuncGetXMLString), rebuilds the reply XML
    ''' from them (FuncSetXMLString), and builds message XML with FuncAppendMessage.
    ''' </summary>
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager. Every call names the connection by strUnqID, so the key
    ''' computed before FuncCreateConnection must stay unchanged until FuncCloseConnection.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Sequence generator, used only by FnSeqNoGen.
    ''' </summary>
    Dim objseq As New TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Queue of records waiting for authorisation. Create and modify paths insert or update the
    ''' queued screen XML under strScrMnVal, approve, R and delete paths remove the entries, and
    ''' FnFetchFrmDB reads one back for tag U.
    ''' </summary>
    Dim objuna As New TTUnAuthorized.TTUnAuthorized

#End Region

#Region "Variables Declared"

    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Runs the business-rule validation that FnSetToDB calls before the create and modify paths.
    ''' </summary>
    Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation

    Dim strTempLink As String
    ''' <summary>
    ''' Reads event values in FnDeleteFrmDB and FnCallFrmUIEvent, which fill their fields directly
    ''' instead of going through FnAssgnEvToStr.
    ''' </summary>
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN

    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config

    ''' <summary>
    ''' Entity-variable collection shared by every method. After FuncGetXMLString has run on the
    ''' screen XML, event values such as evUsrId, evMnuId and evOprtnTag are read from it, and
    ''' FuncSetXMLString builds the reply from it again.
    ''' </summary>
    Private ColnEntVar() As Collection

    ''' <summary>
    ''' _ScrXmlSchema is passed to every FuncGetXMLString call and is copied to objBL and objdal, so
    ''' the ScrXmlSchema property must be set before an entry point runs.
    ''' </summary>
    Dim _ParentMnuId, _ScrXmlSchema, _ParentXML, strScrChangXML, _ScrXmlCaption As String
    Dim _ParentScrId As String

    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String

#Region "Public Variables Declared - For Validations"
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF. It names the draft or queued record that the G, U, GC and A
    ''' paths work on.
    ''' </summary>
    Dim strPKID As String
    Dim StrBrId As String
    Dim strchecksum As String
    ''' <summary>
    ''' Commit decision for FnSetToDB. The Finally block commits only while this is "-1", and any
    ''' failing step sets it to "0".
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String

#End Region

    Dim strCrtdDtTime As String

#Region "Strings Initialized"

    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Connection and queue key. FnAssgnEvToStr builds it from user id, menu id and event date-time
    ''' with spaces removed, while FnFetchFrmDB, FnDeleteFrmDB and FnCallFrmUIEvent recompute it
    ''' without that removal.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Record key for the authorisation queue in the form BrId|PrdID|AcctID, built by FnSetToDB and
    ''' FnFetchFrmDB.
    ''' </summary>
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

    Dim strNameOfSecurity As String
    Dim StrAcctID As String
    Dim StrDateOfIssue As String
    Dim StrDateOfPurchase As String
    Dim strPeriodInDays As String
    Dim StrPeriodInMonths As String
    Dim StrPeriodInYears As String
    Dim StrNoOfUnits As String
    Dim StrFaceValue As String
    Dim StrPrice As String
    Dim StrAmtOfInvestment As String
    Dim StrTxnDate As String
    Dim StrInterestParameters As String
    Dim StrROI As String
    Dim StrDateOfMaturity As String
    Dim Strintparameters As String
    Dim strNameOftheInstitution As String
    Dim strIssuingInstitution As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    Dim StrAssetDesc As String
    Dim StrQty As String
    Dim StrPriceForQty As String
    Dim StrTotalPrice As String
    Dim StrVendorID As String
    Dim StrAMCPeriod As String
    Dim StrAMCStartDt As String

#End Region

#Region "Dataset Initialization"

    ''' <summary>
    ''' Screen dataset shared by the entry points. Each parse of the incoming XML fills it, and the
    ''' paths read and change its first table, TBLCONTROL and TBLCONTROLDEF. FuncSetXMLString turns
    ''' it back into the reply, and FnFetchFrmDB's U path replaces it with the queued copy.
    ''' </summary>
    Dim dsRtn As New Data.DataSet
    Dim dsBy As New Data.DataSet
    ''' <summary>
    ''' Receives the parse done inside FnAssgnEvToStr. FnRtnListItem reads CUS_tShrAcctMst from it.
    ''' </summary>
    Dim ds As New Data.DataSet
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
    Dim dsOM As New DataSet

#End Region

    Dim strTxnFlg As String
    Dim DRW As DataRow
    Dim dradd As DataRow

#Region "Arrays"
    ''' <summary>
    ''' These reply arrays are class fields with three slots, slot 0 for the status and slot 1 for
    ''' XML. Values written in one call stay visible to later calls on the same instance.
    ''' </summary>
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
#End Region
#Region "integers"
    ''' <summary>
    ''' Row index used by FnAssignToDS when the column already exists. No code in this class assigns
    ''' it, so it keeps its default of 0.
    ''' </summary>
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
#End Region

#End Region

#Region " Page Initialisation "

    Dim stropbrid, strUsrID, strDtTime As String

    ''' <summary>
    ''' Prepares the screen for first display. FnAssgnEvToStr loads the shared event fields and a
    ''' second parse fills dsRtn. Then the operator branch from evBrId is written into BrId of the
    ''' first table's first row before the XML is rebuilt. Slot 0 of the reply is always "-1", and
    ''' no connection is opened.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsInit As New DataSet
            Dim strInitRet() As String = New String(2) {}
            dsInit.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The first table needs a BrId column and at least one row, otherwise this assignment
            ' throws.
            dsRtn.Tables(0).Rows(0).Item("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strInitRet(0) = "-1"
            strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strInitRet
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
    ''' Parses strXML into dsEv and ColnEntVar, then copies the event values into class fields that
    ''' the caller and later helpers read. Callers run it before objtxn.FuncCreateConnection because
    ''' it sets strconn and strUnqID.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEv As DataSet)

        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEv, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: user "U1", menu "M5" and date-time "12 00" give "U1M512 00", and removing
            ' the space gives the key "U1M51200".
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")

            ' These repeat evUsrId and evDateTime. The MC path passes strDtTime to the
            ' modification call, while the other calls use strCrtdDtTime.
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region

#Region " Page Execution Starts Here "

    ''' <summary>
    ''' Saves the screen according to evOprtnTag. NC and GC create a record (GC from a draft), MC
    ''' modifies one, R and A run further save paths, and NF saves a draft through FnSetDraft. The
    ''' connection is opened under strUnqID before the branching, and the Finally block commits or
    ''' rolls back and then closes, even after the early Returns. Slot 0 of the reply is the path's
    ''' status and slot 1 the screen XML with the collected messages.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrUnauthAcDel() As String = New String(2) {}
            Dim dsActParam As New DataSet
            Dim dsactAdd As New DataSet
            Dim dsGrd As New DataSet
            Dim dsChrg As New DataSet
            Dim strValidFlg As String = "0"

            Dim strdefAcct As String
            Dim strDepAcctCurr As String
            Dim strLienPkId As String
            Dim strScrMnVal1 As String
            Dim StrSearch As String

            ' StrCommitFld starts at "-1". Any path that never changes it (a successful MC, R,
            ' NF, A) is committed by the Finally block.
            StrCommitFld = "-1"

            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            ' Each of these columns must exist in the first table's first row with a non-null
            ' value. A missing column or DBNull throws, and the Catch then marks the transaction
            ' for rollback.
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            strdefAcct = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrAssetDesc = dsRtn.Tables(0).Rows(0).Item("AssetDesc")
            StrQty = dsRtn.Tables(0).Rows(0).Item("Qty")
            StrPriceForQty = dsRtn.Tables(0).Rows(0).Item("PricePerQty")
            StrTotalPrice = dsRtn.Tables(0).Rows(0).Item("TotalPrice")
            StrVendorID = dsRtn.Tables(0).Rows(0).Item("VendorID")
            StrAMCPeriod = dsRtn.Tables(0).Rows(0).Item("AMCPeriod")
            StrAMCStartDt = dsRtn.Tables(0).Rows(0).Item("AMCStartDt")
            ' GC deletes the draft named by this id, and A reads it again before approving.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Example: branch "01", product "P2" and account "A9" give "01|P2|A9". FnDeleteFrmDB
            ' builds the same form so that it removes the entries queued here.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" +
                            dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" +
                                dsRtn.Tables(0).Rows(0).Item("AcctID")
            strTblName = dsRtn.Tables(0).TableName
            ' Here the display field is the branch from the first table, whereas FnFetchFrmDB
            ' takes it from TBLCONTROL.
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("BrId")
            ' The connection is opened only after FnAssgnEvToStr has set strconn and strUnqID. Of
            ' the tags below, only NC, GC and A call FuncBeginTransaction.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                ' Serializable isolation for the create path. The validator, the creation call,
                ' the queue calls and the draft delete below all run under this key.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                '--- BRANCH VALIDATION STARTS HERE --
                Dim strInputXML As String

                ' The validator gets the screen XML as it is, the values still escaped.
                strInputXML = strXml

                strInputXML = "<MAINTAG>" + strInputXML + "</MAINTAG>"
                ' A "0" in slot 0 means a rule failed. The reply then carries a fixed P020
                ' message, and the transaction is rolled back and closed. The early Return still
                ' passes through Finally, which rolls back and closes a second time because
                ' StrCommitFld is "0".
                strLclRet = objBRVld.FnBrValidation(StrMnuId, strInputXML, strOPRTN, strUnqID, strlang,
                                                        CBool(AllowOverride), ScrXmlCaption, strCrtdDtTime, strCrtdBy, "", "")
                If strLclRet(0) = "0" Then

                    StrCommitFld = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>AMC DATE SHOULD BE GREATER THAN GURANTEE EXPIRY DATE</MSGVALUE></Process></ERRMSG>"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    objtxn.FuncRollbackTransaction(strUnqID)
                    objtxn.FuncCloseConnection(strUnqID)
                    Return strLclRet
                End If
                '--- BRANCH VALIDATION ENDS HERE --

                Dim strNFDep As String
                strNFDep = "Y"

                ' Creates the record. A "-1" in slot 0 means success, and any other value sets
                ' StrCommitFld to "0" so that Finally rolls the whole create back.
                strLclRet = objdal.FuncFAM_sDepreCreation1(strUnqID, _
                                                    strXml, AllowOverride, strlang, strDepAcctCurr, _
                                                    strLienPkId, strOPRTN)

                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                Else
                    StrCommitFld = "-1"
                    strerrmsg = strLclRet(1)
                End If

                ' After a successful create, the full screen XML is inserted into the
                ' authorisation queue under strScrMnVal. Any answer other than "-1" makes the
                ' whole create roll back.
                If StrCommitFld = "-1" Then

                    'Added code for unauthorized starts here--------------------------

                    StrUnauthAcDel = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId,
                    StrDispFld, strCrtdBy, strCrtdDtTime, strXml)
                    If StrUnauthAcDel(0) <> "-1" Then StrCommitFld = "0"

                End If

                ' Runs whether or not creation succeeded. The current dsRtn is serialised and
                ' stored against the same queue key, and a failure here also forces rollback.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)

                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId,
                    StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                If StrRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                ' GC saves from a draft, so the draft named by strPKID is removed in the same
                ' transaction. strLclRet is overwritten by the delete's status, and a failure adds
                ' P027 and forces rollback.
                If strOPRTN = "GC" Then

                    strLclRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                    If strLclRet(0) <> "-1" Then

                        StrCommitFld = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P027",
                                                                "validation", objTheDll.FNReadResource("P027", strlang, "MSG"), "")
                    End If
                End If
                ' Handles the case where a later step failed while slot 0 still reports success.
                ' The reply becomes "0" and the message is reset to E001 alone. Example: creation
                ' answers "-1" and FnInsertUnAuth answers "0", so StrCommitFld is "0" while
                ' strLclRet(0) is "-1"; the reply turns into "0" with E001 and Finally rolls back.
                If StrCommitFld = "0" And strLclRet(0) = "-1" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage("", "E001",
                                                 "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                End If

            ElseIf strOPRTN = "MC" Then

                ' MC runs on the connection opened above without calling FuncBeginTransaction.
                ' Finally still commits or rolls back under strUnqID.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                Dim strInputXML As String

                strInputXML = strXml

                strInputXML = "<MAINTAG>" + strInputXML + "</MAINTAG>"

                ' Same validation and P020 early return as the create path, with the MC tag passed
                ' through.
                strLclRet = objBRVld.FnBrValidation(StrMnuId, strInputXML, strOPRTN, strUnqID, strlang,
                                                        CBool(AllowOverride), ScrXmlCaption, strCrtdDtTime, strCrtdBy, "", "")
                If strLclRet(0) = "0" Then

                    StrCommitFld = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>AMC DATE SHOULD BE GREATER THAN GURANTEE EXPIRY DATE</MSGVALUE></Process></ERRMSG>"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    objtxn.FuncRollbackTransaction(strUnqID)
                    objtxn.FuncCloseConnection(strUnqID)
                    Return strLclRet
                End If

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                ' Sends dsRtn as XML together with strDtTime, strerrmsg and the schema. A "-1" in
                ' slot 0 means the modification succeeded.
                strLclRet = objdal.FuncHO_sMasterModification(strUnqID, strCrtdBy, strDtTime, _
                                dsRtn.GetXml, strerrmsg, _ScrXmlSchema)

                'added code for unauthorized
                strScrChangXML = objTDll.FnDSToXML(dsRtn)

                ' The queued screen XML is refreshed under strScrMnVal whatever the modification
                ' result.
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId,
                     StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                ' A failed modification answers "0" with E001.
                If strLclRet(0) = "-1" Then
                    ' On success P001 is appended and StrCommitFld stays "-1", so Finally commits
                    ' both the modification and the queue update.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001",
                                               "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")

                    strLclRet(0) = "-1"
                Else
                    ' StrCommitFld "0" makes Finally undo the modification and the queue update
                    ' together.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001",
                                                 "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrCommitFld = "0"
                    strLclRet(0) = "0"
                End If

            ElseIf strOPRTN = "R" Then

                Dim strFActInput As String

                strFActInput = objTDll.FnDSToXML(dsRtn)

                ' R sends the screen XML, branch, product and account to FuncFAM_sPurchaseAPP1.
                ' Unlike the other paths, which test for "-1", only "0" counts as failure here.
                ' This path commits or rolls back by itself and returns StrRet, and Finally then
                ' runs again with StrCommitFld still at "-1".
                strLclRet = objdal.FuncFAM_sPurchaseAPP1(strUnqID, strXml, StrBrId, strPrdId, strdefAcct, AllowOverride, strScrMnVal1, _
                                                      StrSearch, strOPRTN, "")

                If strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001",
                                                "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")

                    objtxn.FuncRollbackTransaction(strUnqID)
                Else

                    ' On success the queue entries under strScrMnVal are cleared before the
                    ' commit. FnDelUnAuthRecs writes its answer into strLclRet, but this path
                    ' replies with StrRet.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004",
                                               "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)

                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "NF" Then

                ' FnSetDraft parses the XML again and opens and closes its own connection under
                ' the same strUnqID. Its reply array is reused below, and its XML slot is rebuilt
                ' there.
                strLclRet = FnSetDraft(strXml)
                'FnSetDraft is used for draft processing
            ElseIf strOPRTN = "A" Then

                ' A re-reads HDU_PK_ID and opens a serializable transaction before asking
                ' FnApprove for the approval outcome.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
                strtxnflag = "Y"
                ' The data call below runs only when FnApprove approves ("1").
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                If strAppRet(0) = "1" Then

                ' The schema is handed to the data-access object before the approval data call.
                objdal.ScrXmlSchema = _ScrXmlSchema

                Dim strinst As String = "N"
                Dim strInstEffdt As String = "Y"

                ' Runs the approval data call. On success the queue entries under strScrMnVal are
                ' deleted, P003 is added and the transaction is committed, and the reply status
                ' then comes from FnDelUnAuthRecs, which overwrote strLclRet. On failure E001 is
                ' added and the transaction is rolled back. StrRet(0) is set on both branches, but
                ' the method returns strLclRet.
                strLclRet = objdal.FuncFAM_sINSDepreCreation(strUnqID, strXml, StrBrId, _
                                                        strPrdId, strdefAcct, AllowOverride, strinst, _
                                                        strInstEffdt, strOPRTN, "")

                If strLclRet(0) = "-1" Then

                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    'deleting record in unauthorized
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003",
                                                 "Process", objTDll.FNReadResource("P003", strlang, "MSG"), "")

                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001",
                                              "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

            ElseIf strAppRet(0) = "2" Then
                ' These branches hang off the FnApprove check above, not off the data call's
                ' result. "2" and "4" only record a message id. "3" also sets StrCommitFld to "0"
                ' so that Finally rolls back, and "5" appends P008. No call in these branches
                ' assigns strLclRet, so the reply keeps its earlier contents.
                strMsgID = "P014"

            ElseIf strAppRet(0) = "3" Then
                strMsgID = "P007"
                StrCommitFld = "0"

            ElseIf strAppRet(0) = "4" Then

                strMsgID = "V040"
            ElseIf strAppRet(0) = "5" Then
                strMsgID = "P008"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
            End If
            End If

            ' Common exit for every tag except R. Slot 1 is replaced with the screen XML carrying
            ' strerrmsg, so whatever a helper put there is discarded.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Marks the transaction for rollback so that the Finally block undoes partial work
            ' before the exception propagates.
            StrCommitFld = "0"
            Throw
        Finally
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)

            End If
            ' Closing here covers every exit, including the early validation Returns that already
            ' closed once.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Reads the business date, plus branch, product and account from the CUS_tCusMst and
    ''' CUS_tShrAcctMst tables of ds. When strLclRet reports "0", its message becomes strerrmsg.
    ''' strLclRet is passed ByRef, so the caller sees any status and message written into it.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Dim dsApp As DataSet
        Dim StrTblRowCnt As Integer
        Dim iCnt As Integer
        Dim strdefAcct As String
        Dim strvalDt As String
        Dim strappval() As String = New String(2) {}
        Dim StrApprovedLogicalVal As String
        Try
            strvalDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Both tables must exist in ds with at least one row, otherwise these lookups throw.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strdefAcct = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            'Fetch Success
            dsApp = New DataSet
            If strappval(0) = "0" Then
                dsApp = objTDll.FnXMLToDS(strappval(1), "")
                StrTblRowCnt = dsApp.Tables(0).Rows.Count - 1
                ' For each row, ERRORNO selects the message text in strlang and VALUE fills its
                ' parameters through FnAssgnMsgParam. The result is appended as an ERROR entry,
                ' and slot 1 of strLclRet is kept equal to the growing message.
                For iCnt = 0 To StrTblRowCnt
                    strLclRet(0) = strappval(0)
                    strerrmsg1 = objTDll.FNReadResource(dsApp.Tables(0).Rows(iCnt).Item("ERRORNO"), strlang, "MSG")
                    StrApprovedLogicalVal = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsApp.Tables(0).Rows(iCnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsApp.Tables(0).Rows(iCnt).Item("ERRORNO"), "ERROR", StrApprovedLogicalVal, "")
                    strLclRet(1) = strerrmsg
                Next

            End If
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Saves the screen as a draft in its own transaction and answers with status and screen XML.
    ''' The draft call's "0" means failure and leads to rollback with P026, while any other value
    ''' commits with P005. The Finally block closes the connection on every exit.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        'Saves the record in the draft master
        Try

            Dim strLclRet() As String = New String(2) {}
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

            strconn = objBConfg.GetCnStr
            ' Opens its own connection and serializable transaction under strUnqID. When FnSetToDB
            ' calls this for NF, that key already names the connection opened there.
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.Serializable)
            ' strTxnFlg is "Y" while the transaction is open and goes back to "N" once it is
            ' committed or rolled back. This tells the Catch whether a rollback is still due.
            strTxnFlg = "Y"
            With objdraft

                ' An empty HDU_PK_ID means no draft exists yet, so a new one is inserted under
                ' strScrMnVal. Otherwise the draft with that id is updated in place, which is how
                ' a draft reloaded by FnFetchFrmDB's G path is saved again.
                If dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                    strLclRet = .FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, "", objTDll.FnDSToXML(dsRtn), _
                strCrtdBy, strCrtdDtTime)
                Else

                    strLclRet = .FnUpdateDraft(strUnqID, dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTDll.FnDSToXML(dsRtn), _
                strCrtdBy, strCrtdDtTime)

                End If

            End With
            If strLclRet(0) = "0" Then

                objtxn.FuncRollbackTransaction(strUnqID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", _
                "Process", objTDll.FNReadResource("P026", strlang, "MSG"), "")
            Else
                objtxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", _
                "Process", objTDll.FNReadResource("P005", strlang, "MSG"), "")
            End If

            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return strLclRet

        Catch ex As Exception
            If strTxnFlg = "Y" Then objtxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Loads data for display according to evOprtnTag. M fetches a record for modification, V
    ''' fetches an approved record for viewing, N checks that an account is new, G reloads a draft,
    ''' and U reloads a change waiting for authorisation. Fetched values are copied into dsRtn, and
    ''' the reply is rebuilt from it after evTaskName is set. No transaction is begun, and the
    ''' connection is closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim objBuss As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
            Dim dsMD As DataSet
            Dim dsMat As DataSet

            FnAssgnEvToStr(strXml, ColnEntVar, ds)

            ' Assigning External XML With Schema To DATASET DSRTN
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Recomputed here without removing spaces. When the date-time contains spaces, this
            ' key therefore differs from the one FnAssgnEvToStr produced, and both opening and
            ' closing below use this value.
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime

            ' These columns must exist with non-null values in the first row. They are read for
            ' every tag, G and U included.
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrAssetDesc = dsRtn.Tables(0).Rows(0).Item("AssetDesc")
            StrQty = dsRtn.Tables(0).Rows(0).Item("Qty")
            StrPriceForQty = dsRtn.Tables(0).Rows(0).Item("PricePerQty")
            StrTotalPrice = dsRtn.Tables(0).Rows(0).Item("TotalPrice")
            StrVendorID = dsRtn.Tables(0).Rows(0).Item("VendorID")
            StrAMCPeriod = dsRtn.Tables(0).Rows(0).Item("AMCPeriod")
            StrAMCStartDt = dsRtn.Tables(0).Rows(0).Item("AMCStartDt")

            strTblName = dsRtn.Tables(0).TableName
            ' Unlike FnSetToDB, the display field comes from TBLCONTROL here, and TBLCONTROLDEF
            ' must also be present.
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + _
                                 dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + _
                            dsRtn.Tables(0).Rows(0).Item("AcctID")

            ' strconn was set by FnAssgnEvToStr above. The early-return branches still call
            ' FuncCommitTransaction under this key before returning.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)


            If strOPRTN = "M" Then

                ' For M, a stored AcctStat of "L" rejects with "Account Not Available", "Y"
                ' rejects approved records, and any other value copies the stored fields into the
                ' TBLCONTROL row. An empty result throws at Rows(0), and the exception leaves
                ' after Finally closes the connection.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                'Select the master table in admin
                StrRet = objdal.FuncHO_sSelLoan(strUnqID, _
                             StrBrId, strPrdId, StrAcctID, AllowOverride)


                dsMD = New DataSet
                dsMD = objTDll.FnXMLToDS(StrRet(1), "")


                If dsMD.Tables(0).Rows(0).Item("AcctStat") = "L" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Account Not Available</MSGVALUE></Process></ERRMSG>"

                    objtxn.FuncCommitTransaction(strUnqID)

                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet


                ElseIf dsMD.Tables(0).Rows(0).Item("AcctStat") = "Y" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved Records Cannot be Modified</MSGVALUE></Process></ERRMSG>"

                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                Else

                    ' Two fields have different names in source and screen: PriceForQty fills
                    ' PricePerQty and PartsIncludesInAMC fills PartsAMC. The V path uses the same
                    ' mapping.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetDesc") = dsMD.Tables(0).Rows(0).Item("AssetDesc")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Qty") = dsMD.Tables(0).Rows(0).Item("Qty")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PricePerQty") = dsMD.Tables(0).Rows(0).Item("PriceForQty")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalPrice") = dsMD.Tables(0).Rows(0).Item("TotalPrice")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("VendorID") = dsMD.Tables(0).Rows(0).Item("VendorID")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCPeriod") = dsMD.Tables(0).Rows(0).Item("AMCPeriod")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCStartDt") = dsMD.Tables(0).Rows(0).Item("AMCStartDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCEndDt") = dsMD.Tables(0).Rows(0).Item("AMCEndDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ContractDt") = dsMD.Tables(0).Rows(0).Item("ContractDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Comprehensive") = dsMD.Tables(0).Rows(0).Item("Comprehensive")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PartsAMC") = dsMD.Tables(0).Rows(0).Item("PartsIncludesInAMC")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCAmount") = dsMD.Tables(0).Rows(0).Item("AMCAmount")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsMD.Tables(0).Rows(0).Item("Remarks")
                    StrRet(0) = "-1"

                End If

            ElseIf strOPRTN = "G" Then
                ' These locals hide the class field ds within this branch. The draft row holds the
                ' saved screen XML in its first column, so it is parsed twice, once for the row
                ' and once for the screen.
                Dim ds As New DataSet
                Dim ds1 As New DataSet
                Dim strdraft() As String
                strdraft = objdraft.FnGetDraft(strUnqID, strPKID)
                ds = objTheDll.FnXMLToDS(strdraft(1), "")
                ds1 = objTheDll.FnXMLToDS(ds.Tables(0).Rows(0).Item(0), "")
                ' HDU_PK_ID is put back so that the next NF save reaches FnSetDraft's update
                ' branch for this same draft instead of inserting a new one.
                ds1.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                ' G answers straight from the draft dataset, so dsRtn is not touched and
                ' evTaskName is not changed. The Integer -1 is stored as the string "-1".
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds1, strerrmsg)
                StrRet(0) = -1
                Return StrRet

            ElseIf strOPRTN = "V" Then

                ' For V, Approve "N" rejects with "UnApproved Records Cannot Be Viewed", and
                ' anything else copies the same thirteen fields that M copies.
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                StrRet = objdal.FuncHO_sSelLoan1(strUnqID, _
                             StrBrId, strPrdId, StrAcctID, AllowOverride)


                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                If dsAdd.Tables(0).Rows(0).Item("Approve") = "N" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UnApproved Records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"

                    objtxn.FuncCommitTransaction(strUnqID)

                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet


                Else

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetDesc") = dsAdd.Tables(0).Rows(0).Item("AssetDesc")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Qty") = dsAdd.Tables(0).Rows(0).Item("Qty")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PricePerQty") = dsAdd.Tables(0).Rows(0).Item("PriceForQty")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("TotalPrice") = dsAdd.Tables(0).Rows(0).Item("TotalPrice")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("VendorID") = dsAdd.Tables(0).Rows(0).Item("VendorID")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCPeriod") = dsAdd.Tables(0).Rows(0).Item("AMCPeriod")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCStartDt") = dsAdd.Tables(0).Rows(0).Item("AMCStartDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCEndDt") = dsAdd.Tables(0).Rows(0).Item("AMCEndDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ContractDt") = dsAdd.Tables(0).Rows(0).Item("ContractDt")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Comprehensive") = dsAdd.Tables(0).Rows(0).Item("Comprehensive")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("PartsAMC") = dsAdd.Tables(0).Rows(0).Item("PartsIncludesInAMC")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AMCAmount") = dsAdd.Tables(0).Rows(0).Item("AMCAmount")
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("Remarks") = dsAdd.Tables(0).Rows(0).Item("Remarks")

                    StrRet(0) = "-1"

                End If

            ElseIf strOPRTN = "N" Then

                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption

                'Select the master table in admin
                StrRet = objdal.FuncFAM_sSelRenewalDetails(strUnqID, _
                             StrBrId, strPrdId, StrAcctID, AllowOverride)

                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1), "")

                ' When AssetDesc in the first returned row equals "Y", the account is rejected as
                ' already existing. Otherwise four asset and price fields are copied from the
                ' table named "table" into the first table of dsRtn.
                If dsAdd.Tables(0).Rows(0).Item("AssetDesc") = "Y" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Account Already Exists</MSGVALUE></Process></ERRMSG>"

                    objtxn.FuncCommitTransaction(strUnqID)

                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet

                End If

                dsRtn.Tables(0).Rows(0).Item("AssetDesc") = dsAdd.Tables("table").Rows(0).Item("AssetDesc")
                dsRtn.Tables(0).Rows(0).Item("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                dsRtn.Tables(0).Rows(0).Item("PricePerQty") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                dsRtn.Tables(0).Rows(0).Item("TotalPrice") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")

                StrRet(0) = "-1"

            ElseIf strOPRTN = "U" Then

                ' The queue row stores the screen XML in its first cell, and that XML replaces
                ' dsRtn entirely. HDU_PK_ID is then restored so the reply still names the queued
                ' record.
                strLclRet = objuna.FnGETUnAuth(strUnqID, _
                    strPKID)


                dss = objTDll.FnXMLToDS(strLclRet(1), "")

                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

                ' Passes the queue key, operation tag and ColnEntVar to FnReturnRecStatusEnt
                ' before the reply is built from ColnEntVar.
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, _
                        strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")


                dsMat = New DataSet

                StrRet(0) = "-1"

            End If

            ' Runs for M, V, N, U and any unmatched tag. evTaskName in ColnEntVar is set to
            ' ChkLstBoxLoad before the reply is built from it.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet


        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "Function to delete record from Database"

    ''' <summary>
    ''' Deletes a record that is not yet approved. It reads its event values straight from
    ''' ColnEntVar through objBSyGen instead of calling FnAssgnEvToStr, and it opens a connection
    ''' without beginning a transaction. Records whose Approve flag is "Y" are refused. Queue
    ''' entries are removed with strscrvalch, the same BrId|PrdID|AcctID form that FnSetToDB queues
    ''' under.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            Dim strDelRet() As String = New String(2) {}
            Dim stupd, strscrvalch, strlogdt, strDelDtTime As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlogdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strDelDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            ' StrBrId first takes the event branch and is then replaced below by BrId from the
            ' screen.
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' Built without removing spaces, unlike FnAssgnEvToStr.
            strUnqID = strUsrID + StrMnuId + strDelDtTime
            strconn = objBConfg.GetCnStr


            strscrvalch = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + _
                                 dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + _
                            dsRtn.Tables(0).Rows(0).Item("AcctID")

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            stupd = "INT_tAcctMst"

            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")


            strDelRet = objdal.FuncFAM_sSELPurchase1(strUnqID, StrBrId, _
                strPrdId, StrAcctID, AllowOverride)

            DsSel = New DataSet
            DsSel = objTDll.FnXMLToDS(strDelRet(1), "")

            ' Approve "Y" refuses the delete with "0" and a P020 message. Nothing has been written
            ' by this method at this point.
            If DsSel.Tables(0).Rows(0).Item("Approve") = "Y" Then
                strDelRet(0) = "0"
                strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"

                objtxn.FuncCommitTransaction(strUnqID)
                strDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                strDelRet(0) = "0"
                Return strDelRet
            End If

            strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, _
            strPrdId, StrAcctID)
            ' Here a "-1" from FnDeleteVendor is treated as failure, rolled back and answered "0"
            ' with E001. Any other value removes the queue entry, commits and answers "-1" with
            ' P002.
            If strLclRet(0) = "-1" Then
                strDelRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001",
                                            "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                objtxn.FuncRollbackTransaction(strUnqID)

            Else
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strscrvalch, strlang)
                strDelRet(0) = "-1"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002",
                                           "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                objtxn.FuncCommitTransaction(strUnqID)
            End If
            ' Both branches end here. Slot 1 is the screen XML rebuilt from dsRtn with the delete
            ' message.
            strDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strDelRet


        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region

#Region "Assigning Description Columns In to DS"

    Private Function FnAssignDescrFlds(ByVal ds As DataSet)

        Dim strFamMstout() As String

        Dim ds1 As DataSet
        Try
            ds1 = New DataSet
            If strFamMstout(0) = "-1" Then
                ds1 = objTheDll.FnXMLToDS(strFamMstout(1), "")
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If

            ds.Tables("FAM_tMasterCreation").Rows(0).Item("DSellerCode") = ds1.Tables(0).Rows(0).Item("SellerCode")

        Catch ex As Exception
            Throw

        End Try
    End Function
#End Region

#Region "functions dealing with the scr List Box & Check List Box"

    ''' <summary>
    ''' Returns the XML for a list box chosen by strPurpose, fetched through ObjWELNONO on a
    ''' connection opened under strUnqID and closed in Finally. Only "LCharge" sends a parameter.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Try

            ' VB gives each variable in this Dim its own new Collection. Names and values are
            ' added in matching order, so the nth name pairs with the nth value.
            Dim ColnNme, ColnVal As New Collection
            Dim dsList As New DataSet
            Dim StrXmlRtn As String

            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then
                ' For "LCharge" the product goes out as @P_PrdID, and DBNull or an empty table
                ' gives "Manual". When the table has no PrdID column, strPrdId keeps whatever an
                ' earlier call left in it. Example: PrdID "P2" in the first row sends "P2".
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

                ColnNme.Add("@P_PrdID")
                ColnVal.Add(strPrdId)
            End If

            ' FuncInitComp runs before every list fetch. Purposes other than "LCharge" pass both
            ' collections empty.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnVal, ColnNme)
            StrXmlRtn = objTDll.FnDSToXML(DsObj)

            Return StrXmlRtn

        Catch ex As Exception

            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "Function to control user function"

    ''' <summary>
    ''' Handles a screen event. It parses the XML, reads the event values and opens a connection
    ''' under strUnqID, then replies with slot 0 "-1" and the screen rebuilt from dsOM. The
    ''' connection is closed in Catch and again in Finally.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, _
                                           ByVal ctrlname As String, _
                                           ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim ValDt As String
        Dim strcashier As String
        Dim strlogdt As String
        Dim strEveDtTime As String

        Try

            Dim Dsserv As New DataSet
            Dim Dschkbk As New DataSet
            Dim dsChrg As New DataSet
            Dim dsChrgUpd As New DataSet
            Dim strInsPropSts() As String = New String(2) {}
            Dim dsAcctClose As New DataSet
            Dim ds_Mobile As New DataSet
            Dim strchkStat() As String = New String(2) {}
            Dim dsChkClose As New DataSet

            strLclRet(0) = "-1"

            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

            Dim strUIRet() As String = New String(2) {}

            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)

            strcashier = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strlogdt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strEveDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ValDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Key built without removing spaces, unlike FnAssgnEvToStr.
            strUnqID = strcashier + StrMnuId + strEveDtTime
            strconn = objBConfg.GetCnStr

            objtxn.FuncCreateConnection(strUnqID, strconn)

            strUIRet(0) = "-1"
            strUIRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return strUIRet

        Catch ex As Exception
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally

            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Sets the state of the dependant and personal-detail controls through FnTaskGroup. The mode
    ''' decides between editable and read-only, and strCons decides between the "I" layout and the
    ''' other one.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim bSearch As Boolean

        Try

            bSearch = False
            ' U and H both become ReadOnly. AM first sets TXTConstCode and TXTPrdID and then falls
            ' into the editable branch below, since its mode is not ReadOnly.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            'added for AMC
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If


            If strmode <> "ReadOnly" Then


                ' After the control id, the arguments are the enable, visible, read-only, row-hide
                ' and clear flags, in that order. In editable mode with strCons "I", each listed
                ' control is enabled and visible; with any other strCons, each row is hidden.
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
                ' In read-only mode with "I", each control is visible and read-only; otherwise it
                ' is read-only with its row hidden. Example: strmode "H" and strCons "I" become
                ' ReadOnly, so every control here gets n, y, y, n, n.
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

#End Region

    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

        Try

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Schema used by every FuncGetXMLString call in this class. It is also copied to objBL before
    ''' the MC, M, V and N paths and to objdal before approval.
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

#Region "Seq Number generation"

    ''' <summary>
    ''' Returns the next number of the sequence named Purpose, read from the Value column of the
    ''' first row of the generator's XML answer.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        Try
            Dim strXmlFrmDB As String
            Dim strLcSeqNo As String

            With objseq
                strXmlFrmDB = .GetCurrentValue(strUnqID, Purpose, "")
                ' An empty current value means the sequence does not exist yet. It is initialised
                ' with the fixed settings on this line, and the first number is drawn with the
                ' given prefix and suffix.
                If strXmlFrmDB = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strLcSeqNo = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")

                    FnSeqNoGen = objTDll.FnXMLToDS(strLcSeqNo, "").Tables(0).Rows(0).Item("Value")
                    Exit Function
                End If
                ' For an existing sequence, strlocation takes the third position, which the first
                ' branch fills with the prefix, and fewer arguments are passed.
                strLcSeqNo = .GetNextValue(strUnqID, Purpose, strlocation)
                FnSeqNoGen = objTDll.FnXMLToDS(strLcSeqNo, "").Tables(0).Rows(0).Item("Value")
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Member Grid Detail"

#Region "Grouping Function"
    ''' <summary>
    ''' Per-control state setter that Fntask calls with "y"/"n" flags. VB converts those string
    ''' literals to Char when the call is made.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                ByVal CtlID As String,
                                Optional ByVal yRnEnable As Char = Nothing,
                                Optional ByVal yRnVisible As Char = Nothing,
                                Optional ByVal yRnReadOnly As Char = Nothing,
                                Optional ByVal yRnRowHide As Char = Nothing,
                                Optional ByVal yRnClearCtl As Char = Nothing,
                                Optional ByVal FocusToCtlID As String = Nothing,
                                Optional ByVal IsNewDataRow As Boolean = False)

        Try

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#End Region

#End Region

    ''' <summary>
    ''' Parses strAddsXml into a dataset and stamps approval and audit columns on its ITEMDET table
    ''' according to Oprtn, then returns it as attribute-format XML. It reads the class fields
    ''' strUnqID and StrMnuId, so they must already be set by the caller's event parsing.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String,
        ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim ds As New DataSet
        Try

            Dim dt As New DataTable
            Dim strGetAddUnByDS() As String = New String(2) {}
            ds = objTDll.FnXMLToDS(strAddsXml, "")


            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' When FnChkApprv answers "0", the rows are stamped approved by "Auto" with the
                ' access date, APPROVE "Y", REJECT "N" and SENDTOEDIT "N". Any other answer leaves
                ' them pending with APPROVE "N" and SENDTOEDIT "Y".
                strGetAddUnByDS = objuna.FnChkApprv(strUnqID, StrMnuId)

                If strGetAddUnByDS(0) = "0" Then

                    FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")


                    FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")

                Else

                    ' FnAssignToDS skips empty values, so these "" assignments only add the
                    ' columns where missing and leave existing values unchanged.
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

                ' MC stamps only the modifier and the date. PURPOSE, ID and SUBID are left
                ' untouched.
                FnAssignToDS(ds, "LSTMODBY", AccessdBy, "ITEMDET")

                FnAssignToDS(ds, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then


                strGetAddUnByDS = objuna.FnChkApprv(strUnqID, StrMnuId)

                ' For A, both answers set APPROVE "Y", REJECT "N" and SENDTOEDIT "N"; only the "0"
                ' answer also writes the approver and date.
                If strGetAddUnByDS(0) = "0" Then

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

                FnAssignToDS(ds, "PURPOSE", Purp, "ITEMDET")

                FnAssignToDS(ds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(ds, "SUBID", SubID, "ITEMDET")

            End If


            ' Every Oprtn, including ones not matched above, gets CRTDBY and CRTDDT.
            FnAssignToDS(ds, "CRTDBY", AccessdBy, "ITEMDET")

            FnAssignToDS(ds, "CRTDDT", AccessdDt, "ITEMDET")


            FnAssignAddsToDS = objTDll.FnXMLInAttrFrmt(ds)


        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Assign Column Into Dataset"

    ''' <summary>
    ''' Sets a string column in the table named TblNumber. A new column is added and filled on every
    ''' row, but when the column already exists only the row at index inti is written. An empty
    ''' ItmVal writes nothing in either case. Example: a three-row ITEMDET without APPROVE gets the
    ''' column plus "Y" on all three rows.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, _
                ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim i, Rcnt As Integer
        Try

            If Not (DSet.Tables(TblNumber).Columns.Contains(ItmName)) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                Rcnt = DSet.Tables(TblNumber).Rows.Count - 1
                For i = 0 To Rcnt
                    If Not (ItmVal = "") Then
                        DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                If Not (ItmVal = "") Then
                    DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString

                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds the column to the first table without checking, then fills the first row.
    ''' DataColumnCollection.Add throws DuplicateNameException if the column already exists, and an
    ''' empty table fails at Rows(0).
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, _
                ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds strItmName as a string column when the table lacks it, found by comparing each column
    ''' name in a loop. The value is then written on every row, unlike FnAssignToDS, which writes
    ''' only one row of an existing column. An empty strItmVal leaves the rows unchanged.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, _
                ByVal strItmName As String, _
                ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0") As Object

        Dim i, j As Int32

        Dim colExist As Boolean = False
        Try

            For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                    colExist = True

                    Exit For

                End If

            Next
            If Not (colExist) Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If


            For j = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not (strItmVal = "") Then
                    DSet.Tables(StrTblNum).Rows(j).Item(strItmName) = strItmVal.ToString
                End If

            Next

        Catch ex As Exception
            Throw


        Finally

        End Try

    End Function

#End Region

End Class
End Namespace
