' Handles the server side of one data-entry screen. Each entry point takes the screen's XML and
' splits it into environment values (user, menu, date-time, branch, language, operation tag) and a
' DataSet. It then works on the database through DAL, draft and approval-queue objects. The answer
' is a three-element string array: element 0 is a status, "-1" on most success paths, and element
' 1 is the screen XML rebuilt with any messages. State passes between methods through class
' fields, so FnAssgnEvToStr, or a block that does the same work, must run before anything reads
' strUnqID, strconn, StrMnuId or strlang. Database work goes through objtxn keyed by strUnqID, and
' each entry point that opens a connection closes it in its Finally.
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports System.XML
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.OR_Application
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace OM_CustInfo
''' <summary>
''' Request data is kept in the fields below rather than in locals. Each call overwrites what the
''' previous call left, and later steps of the same call read it back from those fields.
''' </summary>
Public Class OM_AMCService
    ''' <summary>
    ''' Supplies the connection string in FnAssgnEvToStr. FnSetDraft, FnDeleteFrmDB and
    ''' FnCallFrmUIEvent take it from objBConfg instead.
    ''' </summary>
    Dim objBbkConfig As New CBS_Config
    Dim objBL As New WELNONO.BL_CustInfo.clsBL_AMCSERVIVE
    Dim objdraft As New DAL_Draft
    Dim objdal As New WELNONO.DAL_CustInfo.ClsDAL_AMCService
    Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' objTDll and objTheDll are two instances of the same helper and are used interchangeably for
    ''' DataSet/XML conversion and resource text.
    ''' </summary>
    Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction handler. Every call passes strUnqID as the key, so a connection
    ''' opened under one key must be committed, rolled back and closed under exactly the same
    ''' string.
    ''' </summary>
    Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Approval queue object. FnInsertUnAuth, FnUpdateUnAuth, FnApprove, FnDelUnAuthRecs,
    ''' FnGETUnAuth and FnChkApprv are all reached through it, each keyed by menu ID and the record
    ''' key strScrMnVal, or by strPKID.
    ''' </summary>
    Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objadd As New DAL_Address
    Dim objBRVld As New WELNONO.BRValidation.ClsBRValidation
    Dim strTempLink As String
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    ''' <summary>
    ''' Environment values parsed out of the request by FuncGetXMLString. They are read by tag
    ''' (evUsrId, evOprtnTag and so on) with FnRtnEntColValue and are written back into every reply
    ''' by FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Private _ParentMnuId As String
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Dim strScrChangXML As String
    Private _ScrXmlCaption As String
    Private _ParentScrId As String
    Dim strCrtdBy As String
    Dim StrMnuId As String
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    ''' <summary>
    ''' Key of a saved draft or queue entry, taken from HDU_PK_ID in TBLCONTROLDEF. When it is
    ''' empty, FnSetDraft inserts a new draft instead of updating one.
    ''' </summary>
    Dim strPKID As String
    Dim StrBrId As String
    Dim strchecksum As String
    ''' <summary>
    ''' Commit decision read by FnSetToDB's Finally: "-1" commits and any other value rolls back.
    ''' </summary>
    Dim StrCommitFld As String
    Dim stradd As String
    Dim strCrtdDtTime As String
    ''' <summary>
    ''' Accumulated ERRMSG XML. FuncAppendMessage adds entries to it, and FuncSetXMLString embeds it
    ''' in the reply.
    ''' </summary>
    Dim strerrmsg As String
    Dim strlang As String
    Dim strTblName As String
    Dim strOPRTN As String
    ''' <summary>
    ''' Per-request connection key: user ID, menu ID and date-time joined. For example, user "U1",
    ''' menu "M5" and date-time "T 9" give "U1M5T9" once FnAssgnEvToStr strips the space.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Record key for the queue and drafts: BrId, PrdID and AcctID joined by "|". For example,
    ''' "B1", "P2" and "A3" give "B1|P2|A3".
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
    ''' <summary>
    ''' Screen DataSet of the current request. Table 0 is the record row, and TBLCONTROL and
    ''' TBLCONTROLDEF carry control values and the draft/queue key.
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
    Dim dsOM As New DataSet
    Dim strTxnFlg As String
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Reply arrays with three elements: index 0 is the status and index 1 the reply XML.
    ''' </summary>
    Dim StrRet(2) As String
    Dim StrUnRet(2) As String
    Dim StrAddRet(2) As String
    Dim StrRetLcl(2) As String
    Dim strChargeID(2) As String
    Dim Ret(2) As String
    Dim RetDesc(2) As String
    ''' <summary>
    ''' This is a field, not a local. FnSetToDB and the refusals in FnFetchFrmDB return this same
    ''' array, and FnCallFrmUIEvent presets its status.
    ''' </summary>
    Dim strLclRet(2) As String
    Dim strAppRet(2) As String
    Dim StrSelChkLstItems() As String
    ''' <summary>
    ''' Row index that FnAssignToDS writes to when the column already exists. Nothing in this class
    ''' assigns it, so it stays 0.
    ''' </summary>
    Dim inti As Integer
    Dim IntVald As Integer
    Dim strScrMVal As String
    Dim stropbrid, strUsrID, strDtTime As String
    ''' <summary>
    ''' Builds the first response for the screen. It loads the environment fields, reparses the XML
    ''' into dsRtn, puts the user's branch into BrId of the record's first row and returns "-1" with
    ''' the rebuilt XML. The local ds and StrRetLcl hide the fields of the same names, so those
    ''' fields are left untouched. dsRtn must come back with a table and a row, or the BrId write
    ''' throws.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim StrRetLcl(2) As String
            ds.DataSetName = "DETAIL"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' FnAssgnEvToStr has already filled the environment fields. This second parse loads
            ' dsRtn, which is the DataSet actually sent back.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            dsRtn.Tables(0).Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            ' "-1" is the success status used throughout this class.
            StrRetLcl(0) = "-1"
            StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRetLcl
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Property ParentScrId() As String
        Get
            ParentScrId = _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    Public Property ParentMnuId() As String
        Get
            ParentMnuId = _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property

    Public Property ParentXML() As String
        Get
            ParentXML = _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Parses the request and copies its environment values into the fields every other method
    ''' relies on: menu, user, date-time, language, operation tag, branch and screen. It also fills
    ''' the connection string, although no connection is opened here. The parse fills ColnEntVar and
    ''' the DS argument. The function returns no value.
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
            ' The key joins user, menu and date-time, then drops spaces. Methods that rebuild it
            ' without the Replace can produce a different key from this one.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the screen according to evOprtnTag: NC/GC create, MC modify, R runs the purchase step,
    ''' NF saves a draft and A approves. Each branch either leaves its verdict in StrCommitFld or
    ''' commits by itself. Finally commits when StrCommitFld is "-1", otherwise rolls back, and
    ''' always closes the connection; this also runs after the R branch's early Return.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Try
            Dim strUAS(2) As String
            Dim dsEnt As New DataSet
            Dim dsLcl As New DataSet
            Dim dsCmnFromDB As New DataSet
            Dim dsCmnToDB As New DataSet
            Dim strCommitFlg As String
            Dim strAcctIdLcl As String
            Dim strBrCode As String
            Dim strPrdCode As String
            Dim strPurchErrMsg As String
            Dim strPurchScrMnVal As String

            strCommitFlg = "0"
            ' StrCommitFld starts at "-1" (commit). Each failing step below sets it to "0", and no
            ' later step sets it back.
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' These reads need table 0 to hold BrId, PrdID, AcctID, AssetDesc, Qty, Price and
            ' Value in its first row, and TBLCONTROLDEF to hold HDU_PK_ID. A missing table or
            ' column throws before any connection is opened.
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            strAcctIdLcl = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrAssetDesc = dsRtn.Tables(0).Rows(0).Item("AssetDesc")
            StrQty = dsRtn.Tables(0).Rows(0).Item("Qty")
            StrPriceForQty = dsRtn.Tables(0).Rows(0).Item("Price")
            StrTotalPrice = dsRtn.Tables(0).Rows(0).Item("Value")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Same record key format as the strScrMnVal field, for example "B1|P2|A3". The
            ' approval queue calls below find the record by it.
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AcctID")
            strTblName = dsRtn.Tables(0).TableName
            StrDispFld = dsRtn.Tables(0).Rows(0).Item("BrId")
            ' Opens the connection under strUnqID. Only the NC/GC and A branches begin a
            ' transaction on it here.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "NC" Or strOPRTN = "GC" Then
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID)
                Dim strTime As String
                strTime = "Y"

                ' The create call gets the raw request XML. A "-1" from it means success, and in
                ' that case its element 1 becomes strerrmsg.
                strLclRet = objdal.FuncFAM_sDepreCreation1(strUnqID, strXml, AllowOverride, strlang, strBrCode, strPrdCode, strOPRTN)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"

                Else

                    StrCommitFld = "-1"
                    strerrmsg = strLclRet(1)
                End If


                ' After a successful create, the original request XML is queued for approval under
                ' strScrMnVal. If the insert does not return "-1", the whole save is rolled back.
                If StrCommitFld = "-1" Then
                    strUAS = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strXml)
                    If strUAS(0) <> "-1" Then StrCommitFld = "0"
                End If
                ' The queue entry then receives the current dsRtn XML. This runs even after a
                ' failed create, and a non-"-1" result also forces a rollback.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                If StrRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                ' GC means the screen came from a draft, so the draft under strPKID is deleted in
                ' the same transaction. A non-"-1" result from the delete forces a rollback and
                ' appends P027.
                If strOPRTN = "GC" Then
                    strLclRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P027", "validation", objTheDll.FNReadResource("P027", strlang, "MSG"))
                    End If
                End If
                ' Handles a create that succeeded followed by a later queue or draft step that
                ' failed. The status becomes "0" and strerrmsg is replaced, not appended to, by
                ' E001 alone. For example, create returns "-1" and FnUpdateUnAuth returns "0":
                ' StrCommitFld is "0", the reply is "0" with E001, and Finally rolls back.
                If StrCommitFld = "0" And strLclRet(0) = "-1" Then
                    strLclRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                End If

            ElseIf strOPRTN = "MC" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' MC answers "-1" with P001 when the DAL call returned "-1"; otherwise "0" with
                ' E001, and StrCommitFld "0" makes Finally roll back.
                strLclRet = objdal.FuncHO_sMasterModification(strUnqID, strCrtdBy, strDtTime, dsRtn.GetXml(), strerrmsg, _ScrXmlSchema)
                ' The queue entry is updated with the modified screen XML before the DAL result is
                ' checked, so this runs on both outcomes.
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) = "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"))
                    strLclRet(0) = "-1"
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"))
                    strLclRet(0) = "0"
                    StrCommitFld = "0"
                End If
            ElseIf strOPRTN = "R" Then
                Dim srtformFlds As String
                srtformFlds = objTDll.FnDSToXML(dsRtn)
                ' The purchase step gets the key values from table 0 plus the raw request XML.
                ' This branch commits or rolls back by itself and returns StrRet, not strLclRet.
                strLclRet = objdal.FuncFAM_sPurchaseAPP1(strUnqID, strXml, StrBrId, strPrdId, strAcctIdLcl, AllowOverride, strPurchErrMsg, strPurchScrMnVal, strOPRTN)
                ' For R, a "0" from the DAL call is failure: it answers "0" with E001. Anything
                ' else clears the record's queue entries and commits, answering "-1" with P004.
                If strLclRet(0) = "0" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"))
                    ' Finally still runs after the Return below. With StrCommitFld left at "-1",
                    ' it issues its commit again on this key before closing.
                    objtxn.FuncCommitTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "NF" Then
                ' FnSetDraft opens, commits and closes its own connection under the same strUnqID.
                ' This method's Finally then runs its commit and close on that key once more.
                strLclRet = FnSetDraft(strXml)
            ElseIf strOPRTN = "A" Then
                ' Approval re-reads the key, begins a transaction and asks FnApprove whether this
                ' user may approve the entry for strScrMnVal. Only code "1" goes on to write the
                ' record.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID)
                strtxnflag = "Y"
                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                If strAppRet(0) = "1" Then
                objdal.ScrXmlSchema = _ScrXmlSchema
                Dim strPymtStat As String = "N"
                Dim strAuthstat As String = "Y"
                ' The approved record is written with payment status "N" and authorisation status
                ' "Y".
                strLclRet = objdal.FuncFAM_sINSDepreCreation(strUnqID, strXml, StrBrId, strPrdId, strAcctIdLcl, AllowOverride, strPymtStat, strAuthstat, strOPRTN)
                ' On success, the record's queue entries are removed and the work is committed.
                ' The method returns strLclRet, so the caller gets FnDelUnAuthRecs's status, not
                ' the "-1" stored in StrRet.
                If strLclRet(0) = "-1" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "Process", objTDll.FNReadResource("P003", strlang, "MSG"))
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    ' A failed write is rolled back. The caller receives strLclRet, which still
                    ' holds the failed write's status.
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
            Else
                ' The other FnApprove codes turn into a message ID: 2 gives P014, 3 gives P007,
                ' 4 gives V040 and 5 gives P008, which is shown. Only code 3 forces a rollback.
                If strAppRet(0) = "2" Then
                    strMsgID = "P014"
                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                    StrCommitFld = "0"
                ElseIf strAppRet(0) = "4" Then
                    strMsgID = "V040"
                ElseIf strAppRet(0) = "5" Then
                    strMsgID = "P008"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"))
                End If
            End If
            End If
            ' Every branch except R ends here. Element 1 of strLclRet receives the reply XML, and
            ' element 0 keeps whatever status the branch left. For a tag that matches no branch,
            ' no work is done and only the XML is refreshed.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch ex As Exception
            ' Any exception sets the verdict to rollback, so Finally rolls back before the
            ' rethrown exception reaches the caller.
            StrCommitFld = "0"
            Throw
        Finally
            ' The single commit-or-rollback point for the NC/GC, MC and A branches. The connection
            ' is always closed afterwards.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves the unfinished screen as a draft. When HDU_PK_ID is empty it inserts a new draft;
    ''' otherwise it overwrites the draft with that key. Both store dsRtn serialised to XML under
    ''' the user, branch and record key. Status "0" means failure, rolls back and appends P026; any
    ''' other status commits and appends P005.
    ''' </summary>
    Private Function FnSetDraft(ByVal strXml As String) As String()
        Try
            Dim StrRetLcl(2) As String
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Uses its own connection under strUnqID, with the connection string from objBConfg
            ' rather than objBbkConfig.
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID)
            ' strTxnFlg tells the Catch whether a transaction is still open and needs a rollback.
            strTxnFlg = "Y"
            With objdraft
                If dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = "" Then
                    StrRetLcl = .FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                Else
                    StrRetLcl = .FnUpdateDraft(strUnqID, dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), "", objTDll.FnDSToXML(dsRtn), strCrtdBy, strCrtdDtTime)
                End If
            End With
            If StrRetLcl(0) = "0" Then
                objtxn.FuncRollbackTransaction(strUnqID)
                ' The flag is reset after the rollback or commit, so an exception thrown later
                ' does not roll back a transaction that has already ended.
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P026", "Process", objTDll.FNReadResource("P026", strlang, "MSG"))
            Else
                objtxn.FuncCommitTransaction(strUnqID)
                strTxnFlg = "N"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "Process", objTDll.FNReadResource("P005", strlang, "MSG"))
            End If
            StrRetLcl(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRetLcl
        Catch ex As Exception
            If strTxnFlg = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Merges child-record errors into a reply. ds must contain CUS_tCusMst and CUS_tShrAcctMst,
    ''' each with a first row, and their BrID and PrdID overwrite the StrBrId and strPrdId fields.
    ''' strLclRet is ByRef, so the caller's own array is updated and also returned.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim dss As DataSet
            Dim StrRetlcl() As String
            ReDim StrRetlcl(2)
            Dim intChldrenCnt As Integer
            Dim intErrLpCtr As Integer
            Dim strBusnsDt As String
            Dim strMsgWithParam As String
            Dim strAcctId As String
            strBusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            ' A failing status "0" carries its message in element 1. That message becomes the base
            ' that later errors are appended to.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            dss = New DataSet
            If StrRetlcl(0) = "0" Then
                dss = objTDll.FnXMLToDS(StrRetlcl(1))
                intChldrenCnt = dss.Tables(0).Rows.Count - 1
                ' Each row of the error table supplies an ERRORNO resource key and a VALUE. The
                ' resource text has its parameters filled from VALUE and is appended as an ERROR
                ' entry. Element 1 of strLclRet holds the whole list built so far after every
                ' pass.
                For intErrLpCtr = 0 To intChldrenCnt
                    strLclRet(0) = StrRetlcl(0)
                    strerrmsg1 = objTDll.FNReadResource(dss.Tables(0).Rows(intErrLpCtr).Item("ERRORNO"), strlang, "MSG")
                    strMsgWithParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dss.Tables(0).Rows(intErrLpCtr).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dss.Tables(0).Rows(intErrLpCtr).Item("ERRORNO"), "ERROR", strMsgWithParam)
                    strLclRet(1) = strerrmsg
                Next
            End If
            Return strLclRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the screen for evOprtnTag M (modify), G (draft), V (view), N (renewal) or U (queue
    ''' entry). M, V and N return early with status "0" and a fixed P020 message when the record's
    ''' state does not allow the action. Otherwise the stored values are copied into dsRtn, and the
    ''' reply carries evTaskName "ChkLstBoxLoad". G returns the stored draft as it is. Finally
    ''' closes the connection on every path.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim objXML As New TTXMLMessage.clsXMLMessage
            Dim tblVldecTable, BusinessDateTable, VldecTable As DataTable
            Dim dsUnAuth As DataSet

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Rebuilt without removing spaces, unlike FnAssgnEvToStr. This method opens and closes
            ' its connection with this same value, so the two calls match.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrAssetDesc = dsRtn.Tables(0).Rows(0).Item("AssetDesc")
            StrQty = dsRtn.Tables(0).Rows(0).Item("Qty")
            StrPriceForQty = dsRtn.Tables(0).Rows(0).Item("Price")
            StrTotalPrice = dsRtn.Tables(0).Rows(0).Item("Value")
            strTblName = dsRtn.Tables(0).TableName
            ' Unlike FnSetToDB, the display value comes from TBLCONTROL, so this request must
            ' carry that table with a row.
            StrDispFld = dsRtn.Tables("TBLCONTROL").Rows(0).Item("BrId")
            ' HDU_PK_ID is read here for every tag. G and U use it as the draft or queue key.
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AcctID")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet = objdal.FuncHO_sSelLoan(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                Dim dsAcctSt As New DataSet
                dsAcctSt = objTDll.FnXMLToDS(StrRet(1))
                ' AcctStat "L" or "Y" stops the modify. The reply is status "0" with a P020
                ' message that replaces strerrmsg, and dsRtn is sent back unchanged.
                If dsAcctSt.Tables(0).Rows(0).Item("AcctStat") = "L" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Account Not Available</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If
                If dsAcctSt.Tables(0).Rows(0).Item("AcctStat") = "Y" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved Records Cannot be Modified</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If

                ' Sets the warranty date control's flags (enable "n", visible "y", read-only "y")
                ' before the stored values are copied in.
                FnTaskGroup(dsRtn, "TTDwarrantyDt_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                ' Stored column names differ from the screen's. PriceForQty feeds Price,
                ' TotalPrice feeds Value, WarrantyExpDt feeds warrantyDt, and ComplaintDate and
                ' VisitDate feed ComplaintDt and VisitDt. All copies go to the first TBLCONTROL
                ' row.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetDesc") = dsAcctSt.Tables(0).Rows(0).Item("AssetDesc")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Qty") = dsAcctSt.Tables(0).Rows(0).Item("Qty")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Price") = dsAcctSt.Tables(0).Rows(0).Item("PriceForQty")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Value") = dsAcctSt.Tables(0).Rows(0).Item("TotalPrice")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("warrantyDt") = dsAcctSt.Tables(0).Rows(0).Item("WarrantyExpDt")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Isgurantee") = dsAcctSt.Tables(0).Rows(0).Item("IsGurantee")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ComplaintDt") = dsAcctSt.Tables(0).Rows(0).Item("ComplaintDate")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("VisitDt") = dsAcctSt.Tables(0).Rows(0).Item("VisitDate")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PartsReplaced") = dsAcctSt.Tables(0).Rows(0).Item("PartsReplaced")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfReplacement") = dsAcctSt.Tables(0).Rows(0).Item("DateOfReplacement")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("CostIncurred") = dsAcctSt.Tables(0).Rows(0).Item("CostIncurred")

                StrRet(0) = "-1"
            ElseIf strOPRTN = "G" Then
                Dim dsFetXml1, dsFetXml2 As New DataSet
                Dim strFetchxml As String()
                ' The draft comes back as XML whose first table's first cell holds the saved
                ' screen XML, so it is parsed twice.
                strFetchxml = objdraft.FnGetDraft(strUnqID, strPKID)
                dsFetXml1 = objTheDll.FnXMLToDS(strFetchxml(1))
                dsFetXml2 = objTheDll.FnXMLToDS(dsFetXml1.Tables(0).Rows(0)(0))
                ' Writing strPKID back into HDU_PK_ID makes a later NF save update this draft
                ' instead of inserting a new one.
                dsFetXml2.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsFetXml2, strerrmsg)
                ' The Integer -1 goes into a String array, so it is stored as "-1". This branch
                ' returns before evTaskName is set.
                StrRet(0) = -1
                Return StrRet
            ElseIf strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet = objdal.FuncHO_sSelLoanView(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                dsAdd = objTDll.FnXMLToDS(StrRet(1))
                ' Only approved records can be viewed. Approve "N" returns status "0" with a P020
                ' message.
                If dsAdd.Tables(0).Rows(0).Item("Approve") = "N" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>UnApproved Records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If

                ' Uses the same column mapping as the modify branch.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AssetDesc") = dsAdd.Tables(0).Rows(0).Item("AssetDesc")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Qty") = dsAdd.Tables(0).Rows(0).Item("Qty")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Price") = dsAdd.Tables(0).Rows(0).Item("PriceForQty")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Value") = dsAdd.Tables(0).Rows(0).Item("TotalPrice")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("warrantyDt") = dsAdd.Tables(0).Rows(0).Item("WarrantyExpDt")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Isgurantee") = dsAdd.Tables(0).Rows(0).Item("IsGurantee")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ComplaintDt") = dsAdd.Tables(0).Rows(0).Item("ComplaintDate")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("VisitDt") = dsAdd.Tables(0).Rows(0).Item("VisitDate")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("PartsReplaced") = dsAdd.Tables(0).Rows(0).Item("PartsReplaced")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("DateOfReplacement") = dsAdd.Tables(0).Rows(0).Item("DateOfReplacement")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("CostIncurred") = dsAdd.Tables(0).Rows(0).Item("CostIncurred")

                StrRet(0) = "-1"
            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet = objdal.FuncFAM_sSelRenewalDetails(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
                dsAdd = New DataSet
                dsAdd = objTDll.FnXMLToDS(StrRet(1))
                ' The check reads the AssetDesc column of the renewal result. A "Y" there returns
                ' status "0" with "Account Already Exists".
                If dsAdd.Tables(0).Rows(0).Item("AssetDesc") = "Y" Then
                    strLclRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Account Already Exists</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return strLclRet
                End If

                FnTaskGroup(dsRtn, "TTDwarrantyDt_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                ' Renewal copies into table 0 rather than TBLCONTROL, from the result table named
                ' "table", and sets warrantyDt from AMCEndDt.
                dsRtn.Tables(0).Rows(0).Item("AssetDesc") = dsAdd.Tables("table").Rows(0).Item("AssetDesc")
                dsRtn.Tables(0).Rows(0).Item("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                dsRtn.Tables(0).Rows(0).Item("Price") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                dsRtn.Tables(0).Rows(0).Item("Value") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")
                dsRtn.Tables(0).Rows(0).Item("warrantyDt") = dsAdd.Tables("table").Rows(0).Item("AMCEndDt")

                StrRet(0) = "-1"
            ElseIf strOPRTN = "U" Then
                ' A queue entry is stored the same nested way as a draft. Its first cell is the
                ' screen XML, which replaces dsRtn, and the key is written back to HDU_PK_ID.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1))
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0))
                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                ' Receives ColnEntVar, and that collection is serialised into the reply below.
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                dsUnAuth = New DataSet
                StrRet(0) = "-1"
            End If
            ' Sets evTaskName in the environment values so the reply XML carries "ChkLstBoxLoad".
            ' The G branch and the early refusals return before reaching this.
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
    ''' Deletes the record named by BrId, PrdID and AcctID in table 0 unless it is already approved.
    ''' It reads environment values directly instead of through FnAssgnEvToStr, so strUnqID keeps
    ''' any spaces in the date-time and strconn comes from objBConfg. The queue cleanup is keyed by
    ''' the local strScrMnVal, not the field.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim StrRet(2) As String
            Dim strLogDt As String
            Dim strCrtdDt As String
            Dim strScrMnVal As String
            Dim strFetchFuncName As String

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strCrtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Both evBrID and evBrId are read. StrBrId is overwritten again from table 0 before
            ' the delete.
            StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strUnqID = strUsrID & StrMnuId & strCrtdDt
            strconn = objBConfg.GetCnStr

            strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AcctID")
            ' The ds field is reparsed from the same request, and strXml is reassigned to its
            ' serialised form.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strFetchFuncName = "INT_tAcctMst"
            StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
            strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
            StrAcctID = dsRtn.Tables(0).Rows(0).Item("AcctID")
            StrRet = objdal.FuncFAM_sSELPurchase1(strUnqID, StrBrId, strPrdId, StrAcctID, AllowOverride)
            DsSel = New DataSet
            DsSel = objTDll.FnXMLToDS(StrRet(1))
            ' An approved record (Approve "Y") is refused with status "0" and a P020 message, and
            ' dsRtn is sent back unchanged.
            If DsSel.Tables(0).Rows(0).Item("Approve") = "Y" Then
                StrRet(0) = "0"
                strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"
                objtxn.FuncCommitTransaction(strUnqID)
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                StrRet(0) = "0"
                Return StrRet
            End If
            strLclRet = objdal.FnDeleteVendor(strUnqID, StrBrId, strPrdId, StrAcctID)
            ' Here a "-1" from FnDeleteVendor is handled as failure, rolled back and answered "0"
            ' with E001; any other value removes the record's queue entries, commits and answers
            ' "-1" with P002.
            If strLclRet(0) = "-1" Then
                StrRet(0) = "0"
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"))
                objtxn.FuncRollbackTransaction(strUnqID)
            Else

                ' Removes all queue entries for the record key so no approval remains pending for
                ' a deleted record.
                strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                StrRet(0) = "-1"

                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"))
                objtxn.FuncCommitTransaction(strUnqID)

            End If

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Private Function FnAssignDescrFlds(ByVal ds As DataSet)
        Try
            Dim dsTemp As New DataSet
            Dim StrRet() As String
            If StrRet(0) = "-1" Then
                dsTemp = objTheDll.FnXMLToDS(StrRet(1))
                ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
            End If
            ds.Tables("FAM_tMasterCreation").Rows(0).Item("DSellerCode") = dsTemp.Tables(0).Rows(0).Item("SellerCode")
        Catch ex As Exception
            Throw
        End Try
    End Function
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim BC As New Collection
            Dim VC As New Collection
            Dim dsTmp As New DataSet
            Dim strTmp As String
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)

            If strPurpose = "LCharge" Then
                ' PrdID falls back to "Manual" when the table has no rows or the value is DBNull.
                ' If the column is absent, strPrdId keeps the value it already held in the field.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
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
                BC.Add("@P_PrdID")
                VC.Add(strPrdId)


            End If
            ' The list component is initialised before each lookup.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, VC, BC)
            strTmp = objTDll.FnDSToXML(DsObj)
            Return strTmp
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Answers a UI event by reparsing the request into dsOM and returning status "-1" with that
    ''' DataSet re-serialised. Environment values are read twice, once by FnAssgnEvToStr and once
    ''' here. It has no declared return type, so it hands back an Object holding the three-element
    ''' string array.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            Dim dsTxnDet As New DataSet
            Dim dsClosure As New DataSet
            Dim dsPpl As New DataSet
            Dim dsPplChild As New DataSet
            Dim StrRet1(2) As String
            Dim dsFlag As New DataSet
            Dim dsEnt As New DataSet
            Dim strRetGrpid(2) As String
            Dim dsCrLnPrdDefRet As New DataSet
            Dim strOprId As String
            Dim strLogDt As String
            Dim strCrtdDt As String
            Dim strBusnsDt As String

            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            Dim strEvtRet(2) As String
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsOM, strerrmsg, _ScrXmlSchema)
            strOprId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt")
            strCrtdDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strBusnsDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            ' Rebuilt without stripping spaces, so the key can differ from the one FnAssgnEvToStr
            ' set a moment earlier. The connection opened under it is closed by the Catch and
            ' again by Finally.
            strUnqID = strOprId & StrMnuId & strCrtdDt
            strconn = objBConfg.GetCnStr
            objtxn.FuncCreateConnection(strUnqID, strconn)
            strEvtRet(0) = "-1"
            strEvtRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, strerrmsg)
            Return strEvtRet
        Catch ex As Exception
            objtxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Sets display flags for a fixed list of customer-detail controls through FnTaskGroup, whose
    ''' flag parameters run enable, visible, read-only, row-hide, clear. Modes "U" and "H" are
    ''' treated as ReadOnly, and "AM" first sets TXTConstCode and TXTPrdID. strmode (ReadOnly or
    ''' not) and strCons ("I" or anything else) then pick one of four patterns, applied to the ds
    ''' object passed in.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim mandatoryfld As Boolean = False

            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strmode = "AM" Then
                FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            ' The four patterns are: editable with "I" gives "y","y","n"; editable otherwise gives
            ' "n","n","n" with row-hide "y"; ReadOnly with "I" gives "n","y","y"; ReadOnly
            ' otherwise gives "n","n","y" with row-hide "y". For example, strmode "H" with strCons
            ' "I" becomes ReadOnly and takes "n","y","y","n","n".
            If strmode <> "ReadOnly" Then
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
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try

        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Schema passed to every FuncGetXMLString call and copied into objBL and objdal. Set it before
    ''' calling any entry point, since every parse uses it.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            ScrXmlSchema = _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Copied into objBL in the MC, M, V and N branches.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            ScrXmlCaption = _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the next value of the sequence named by Purpose. When the sequence has no current
    ''' value, it is initialised with fixed settings and the first value uses strPrefx and strSuffx.
    ''' Later calls pass strlocation instead. Either way the result is the Value column of the first
    ''' row of the returned XML.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strSeqV As String
            Dim strNxtseqV As String

            With objseq
                strSeqV = .GetCurrentValue(strUnqID, Purpose)
                If strSeqV = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strNxtseqV = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(strNxtseqV).Tables(0).Rows(0).Item("Value")
                Else
                    strNxtseqV = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNxtseqV).Tables(0).Rows(0).Item("Value")
                End If
            End With
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Callers pass one control ID and single "y"/"n" characters in the order enable, visible,
    ''' read-only, row-hide, clear, plus an optional focus target and a new-row flag.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of an address XML and returns it in
    ''' attribute format. NC/GC and A ask FnChkApprv whether approval is needed, and "0" marks the
    ''' rows auto-approved with LSTAPPRVDBY "Auto". MC records only who modified the data and when.
    ''' CRTDBY and CRTDDT are set for every operation. It reads the strUnqID and StrMnuId fields, so
    ''' FnAssgnEvToStr must have run first.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim dsAddDetls As New DataSet
            Dim AddNode As New DataTable
            Dim strAdd As String
            Dim strAdds(2) As String
            dsAddDetls = objTDll.FnXMLToDS(strAddsXml)
            If Oprtn = "NC" Or Oprtn = "GC" Then
                strAdds = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAdds(0) = "0" Then
                    FnAssignToDS(dsAddDetls, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAddDetls, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "SENDTOEDIT", "N", "ITEMDET")

                Else
                    ' Empty strings only add the column. FnAssignToDS writes nothing for "", so
                    ' LSTAPPRVDBY, LSTAPPRVDDT and REJECT stay null in every row.
                    FnAssignToDS(dsAddDetls, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsAddDetls, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAddDetls, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAddDetls, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsAddDetls, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAddDetls, "LSTMODDT", AccessdDt, "ITEMDET")

            ElseIf Oprtn = "A" Then
                strAdds = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strAdds(0) = "0" Then
                    FnAssignToDS(dsAddDetls, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAddDetls, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "SENDTOEDIT", "N", "ITEMDET")


                Else
                    ' Under A without the auto path, APPROVE is still "Y", but no approver name or
                    ' date is written.
                    FnAssignToDS(dsAddDetls, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAddDetls, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAddDetls, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAddDetls, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAddDetls, "SUBID", SubID, "ITEMDET")

            End If

            FnAssignToDS(dsAddDetls, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAddDetls, "CRTDDT", AccessdDt, "ITEMDET")
            strAdd = objTDll.FnXMLInAttrFrmt(dsAddDetls)
            Return strAdd
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sets a column on the table named by TblNumber. Because it is a string, the table is looked
    ''' up by name, and the default "0" names a table called "0". A new column is created as String
    ''' and the value is written to every row; for an existing column only row inti is written, and
    ''' an empty ItmVal writes nothing. For example, ITEMDET with three rows and no APPROVE column:
    ''' "Y" adds the column and sets all three rows, and a second call with "N" changes only row 0.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intLp As Integer
            If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intLp = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(intLp).Item(ItmName) = ItmVal.ToString()
                Next
            Else
                If ItmVal <> "" Then DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString()
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds the column to the first table unconditionally and sets it on the first row. An existing
    ''' column of that name makes Columns.Add throw, and an empty table throws on Rows(0).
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
    ''' Checks the column names itself and adds a String column when none matches. It then writes
    ''' the value to every row, whether or not the column already existed. An empty value leaves the
    ''' rows untouched.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnClmExists As Boolean = False
        Try
            Dim IntLoop As Integer
            For IntLoop = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(IntLoop).ColumnName = strItmName Then
                    blnClmExists = True
                    Exit For
                End If
            Next
            If blnClmExists = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
            End If
            For IntLoop = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If strItmVal <> "" Then DSet.Tables(StrTblNum).Rows(IntLoop).Item(strItmName) = strItmVal.ToString()
            Next
        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
End Class
End Namespace
