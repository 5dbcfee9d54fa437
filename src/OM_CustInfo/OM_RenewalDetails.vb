' Handles a renewal screen on the server side: each public entry point takes the screen's XML,
' parses it with clsXMLMessage into the shared dsRtn dataset and the ColnEntVar event variables,
' and branches on the operation tag that FnAssgnEvToStr reads from evOprtnTag. FnFetchFrmDB loads
' data for new, modify, pending-copy and view requests. FnSetToDB saves, modifies, approves or
' rejects, and FnDeleteFrmDB removes a record; all three go through clsDAL_Renewal and the
' pending-authorisation store in TTUnAuthorized. Database work runs on a connection that objtxn
' keys by the strUnqID string, with a transaction for most save operations. Results return as a
' string array whose item 0 is a status ("-1" for success on most paths) and whose item 1 is the
' dataset re-serialised with any appended messages, while Fntask, FntaskMember and FnTaskGroup
' fill the TBLOMTASK table of per-control display rules.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage

Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo

Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONO.CUS.DAL

Namespace OM_CustInfo
    Public Class OM_RenewalDetails

#Region "         Variable Declaration          "

        ''' <summary>
        ''' Supplies the connection string through GetCnStr, which FnAssgnEvToStr stores in strconn;
        ''' objBConfg further down is a second instance of the same type that FnDeleteFrmDB uses the
        ''' same way.
        ''' </summary>
        Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private objBL As New WELNONO.BL_CustInfo.ClsBL_Renewal
        Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft

        Dim strUsrID As String
        Dim strLogDtTime As String
        ''' <summary>
        ''' Renewal data access: every fetch, save, approval, reject and delete of the renewal
        ''' record goes through this object, and most of its calls here return a status in item 0
        ''' and an XML payload in item 1.
        ''' </summary>
        Private objdal As New WELNONO.DAL_CustInfo.clsDAL_Renewal
        Private objdalcom As New WELNONO.CUS.DAL.clsDAL_CusComFunctions
        Private ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        ''' <summary>
        ''' objTDll and objTheDll are two instances of the same helper type; the methods below use
        ''' either one for dataset-to-XML conversion and for reading message resources in the user's
        ''' language.
        ''' </summary>
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Connection and transaction manager keyed by strUnqID: create, begin, commit, rollback
        ''' and close are all given that same key, so strUnqID has to be built (by FnAssgnEvToStr or
        ''' FnDeleteFrmDB) before any of them runs.
        ''' </summary>
        Private objtxn As New DAComCon
        Private objsys As New WELNONO.DAL_WELNONO.clsWELNONO
        Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Pending-authorisation store: saves put a copy of the screen XML here under the menu id
        ''' plus strScrMnVal, approval, rejection and deletion remove it, and the U fetch in
        ''' FnFetchFrmDB reads it back by HDU_PK_ID.
        ''' </summary>
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Private objBSGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Private objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Private objadd As New DAL_Address
        ''' <summary>
        ''' Event variables (user, menu, branch, language, operation tag, time) taken from the
        ''' incoming XML by FuncGetXMLString and written back around the outgoing dataset by
        ''' FuncSetXMLString; FnRtnEntColValue reads single values out of it.
        ''' </summary>
        Private ColnEntVar() As Collection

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
        Dim StrBrId As String
        Dim strchecksum As String
        ''' <summary>
        ''' Decides the outcome of FnSetToDB's Finally block: "-1" commits the transaction keyed by
        ''' strUnqID and any other value rolls it back. It is reset to "-1" at the start of each
        ''' FnSetToDB call and set to "0" on failure paths and when an exception escapes.
        ''' </summary>
        Dim StrCommitFld As String
        Dim stradd As String
        Dim strCrtdDtTime As String
        Dim strerrmsg As String
        Dim strlang As String 'Used to store the language code reference 
        Dim strTblName As String
        ''' <summary>
        ''' Operation tag from evOprtnTag. FnSetToDB handles NC, GC, MC, A and R; FnFetchFrmDB
        ''' handles M, N, U and V; any other tag skips every branch and only re-serialises dsRtn.
        ''' </summary>
        Dim strOPRTN As String
        ''' <summary>
        ''' Key for objtxn's connection and transaction, built from user id, menu id and event time;
        ''' being a field, it is replaced by each later call on the same instance, as is all other
        ''' per-call state kept in these fields.
        ''' </summary>
        Dim strUnqID As String
        Dim Strpurpose As String
        ''' <summary>
        ''' Record key for the pending-authorisation store: BrId, PrdID and AccountID joined by "|",
        ''' so branch B1, product P2 and account A3 give "B1|P2|A3".
        ''' </summary>
        Dim strScrMnVal As String
        Dim strMsgID As String ' Used to store Message Id used in FnAppenmessage Function
        Dim StrFldNm As String
        Dim StrtblNm As String
        Dim mode As String
        Dim strconn As String
        Dim strPrdId As String
        Dim StrDispFld As String
        Dim strSellerCode As String
        Dim StrName As String
        Dim StrAccountId As String
        Dim StrNewAcctID As String
        Dim StrGLHeadId As String
        Dim StrMsgParam As String
        Dim strscreenxml As String
        Dim StrOprBrId As String
        Dim strtxnflag As String
        Dim strScrID As String
        Dim tranmode1 As Boolean
        Dim tranmode2 As Boolean

        ''' <summary>
        ''' Screen dataset of the current call: table 0 holds the renewal fields (BrId, PrdID,
        ''' AccountID, NewAcctId, Qty and so on) and TBLCONTROLDEF holds HDU_PK_ID. Each entry point
        ''' refills it from the incoming XML and returns it re-serialised.
        ''' </summary>
        Dim dsRtn As New DataSet
        Dim dsBy As New DataSet
        Dim ds As New DataSet
        Dim DsSel As New DataSet
        Dim dss As New DataSet
        Dim dsdraft As New DataSet
        Dim dsChrgTmp As New DataSet
        Dim dsnew As New DataSet
        Dim DsObj, dsAddRef As New DataSet
        Dim dsAdd, dsDesc As New DataSet
        Dim dssnew As New DataSet
        Dim dssupd As New DataSet
        Dim dsreturn As New DataSet


        Dim DRW As DataRow
        Dim dradd As DataRow

        ''' <summary>
        ''' Status and payload arrays returned by the data-access and authorisation objects; an
        ''' upper bound of 2 gives three slots, of which the code reads and writes items 0 and 1.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String
        Dim strChargeID(2) As String
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        ''' <summary>
        ''' Result array shared by FnSetToDB and FnCallFrmUIEvent: they reassign it from DAL
        ''' results, then put the outgoing XML into item 1 and return it, so item 0 carries whatever
        ''' status the last assignment left.
        ''' </summary>
        Dim strLclRet(2) As String
        Dim strAppRet(2) As String


        Dim StrSelChkLstItems() As String
        ''' <summary>
        ''' inti is the loop counter of the charge-id loop in FnCallFrmUIEvent.
        ''' </summary>
        Dim inti, IntVald As Integer
        Dim strScrMVal As String
        Dim stropbrid As String


#End Region 'Created on 11 jan 07
#Region "New Flow"

        '******************************************************************
        'Purpose:FnInitPage of WELNONO OM
        'Inputs:strXml,AllowOverride
        'Returns: dataset
        'Calls:
        'Created on 1 NOv 07
        '******************************************************************

        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Parses the XML twice: FnAssgnEvToStr fills dsEVE and the event fields (connection
            ' string, language, unique key), then a second parse refreshes dsRtn. The result is
            ' always status "-1" with the re-serialised dsRtn, and any exception is rethrown
            ' unchanged.
            Try
                Dim dsEVE As New DataSet
                Dim StrEVE(2) As String
                dsEVE.DataSetName = "DETAIL"

                FnAssgnEvToStr(strXml, ColnEntVar, dsEVE)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' The screen's BrId is overwritten with the user's branch from evBrId; table 0
                ' must already hold a row, or this indexer throws.
                dsRtn.Tables(0).Rows(0).Item("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                StrEVE(0) = "-1"
                StrEVE(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrEVE
            Catch
                Throw
            End Try

        End Function
#End Region
#Region "         Error Message Handling    "
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property

        ''' <summary>
        ''' FnSetToDB assigns evScrId to _ParentMnuId before reading it, so a value set through this
        ''' property does not reach the check in its MC branch.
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
        ''' Parses strXML into DS and the event variables, then copies the common event values into
        ''' fields used by later steps: strconn for the connection, strlang for messages and
        ''' strOPRTN for branching. Every caller passes the ColnEntVar field itself, so the Coln
        ''' parameter and the field refer to the same array. It must run before objtxn is used,
        ''' because it builds strUnqID.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, _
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

                ' Example: user "U1", menu "M9" and time "12 30" give "U1M912 30", which the space
                ' removal turns into "U1M91230".
                strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")

            Catch Exp As Exception
                Throw
            End Try
        End Function
#End Region
#Region "New Code for renewals"

        '******************************************************************
        'Purpose:FnSetToDB of WELNONO OM
        'Inputs:strXml,AllowOverride
        'Returns: dataset
        'Calls:
        'Created on 1 NOv 07
        '******************************************************************

        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            ' Saves the renewal according to strOPRTN. One connection is opened up front, each
            ' save branch begins its own ReadCommitted transaction, and the Finally block commits
            ' when StrCommitFld is still "-1", rolls back otherwise, and always closes the
            ' connection. For the DAL and authorisation calls in the NC, GC, MC and A branches a
            ' "-1" status means success.
            Dim strRenwlWithRedmp, strRenwlQty As String
            Dim strLstSchedDate, strMatDate, StrMinLstSchedDate, StrValueDt As String
            Dim strRenewalPrd, strInstNum, strRenwlFromDate, strRenwlToDate, strNoOfMonths As String
            Dim strdepnat, strDepMat As String
            Dim strCrtdDt As String
            Dim strAppValueDt, strAppTransferAmt, strtranAmt, strIntrDt As String
            Dim rsltGrdCusLnkDtls() As String
            Dim dsUpd As DataSet
            Dim dsCnt As DataSet
            Dim intCtr As Integer
            Dim strPriceForQty As String
            Dim strTotPrice As String
            Dim strTransferQty, strTransferAmt As String
            Dim strCusId As String
            Dim strAcctNumCtr As String = "0"
            Dim strTransID As String
            Dim dsCount As DataSet
            Dim DsHistAct As DataSet
            Dim rsltCusLnk() As String


            Try

                Dim rsltAddres(2) As String
                Dim IntRowCount, intAccCharge, intGrdCount As Integer
                Dim dsCount1 As New DataSet
                Dim dsUPDDTLS As New DataSet
                Dim dsUPDACCHARGE As New DataSet
                ' Reset on every call, so a failure status left in this field by an earlier call
                ' on the same instance cannot turn this call's commit into a rollback.
                StrCommitFld = "-1"
                ' The first parse fills the shared ds and the event fields; the second fills
                ' dsRtn, which the rest of the method reads and returns.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' These reads assume row 0 and the named columns exist; the values go into String
                ' fields, so a missing or DBNull value raises an exception and the Catch block
                ' marks the call for rollback.
                StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
                strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
                StrAccountId = dsRtn.Tables(0).Rows(0).Item("AccountID")
                StrNewAcctID = dsRtn.Tables(0).Rows(0).Item("NewAcctId")
                strRenwlQty = dsRtn.Tables(0).Rows(0).Item("Qty")
                strPriceForQty = dsRtn.Tables(0).Rows(0).Item("PriceForQty")
                strTotPrice = dsRtn.Tables(0).Rows(0).Item("TotalPrice")
                strTransferQty = dsRtn.Tables(0).Rows(0).Item("TransferQty")
                strTransferAmt = dsRtn.Tables(0).Rows(0).Item("TransferAmt")
                StrValueDt = dsRtn.Tables(0).Rows(0).Item("ValueDt")

                ' Here the MC branch below uses _ParentMnuId only as a non-empty test that decides
                ' whether earlier pending records for this key are deleted and re-read before the
                ' new copy is stored.
                _ParentMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AccountID")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables(0).Rows(0).Item("BrId") 'Display field value of the maintable 


                ' Connection opened under strUnqID; the branch chosen below begins its transaction
                ' on it, and the Finally block closes it whatever happens.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' New-record path: the DAL insert runs first, and only when it reports "-1" is a
                ' pending copy of the original XML stored. If that store fails, StrCommitFld
                ' becomes "0" so Finally rolls the insert back, E001 replaces the message and
                ' strLclRet(0) is set to "0" for the caller.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    ' This local hides the strtxnflag field for the rest of this branch only.
                    Dim strtxnflag As String
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    ' call business method
                    strLclRet = objdal.FuncFAM_sRenewalDetailsCON(strUnqID, StrBrId, strXml, strPrdId, StrAccountId, StrNewAcctID, strRenwlQty, strPriceForQty, strTotPrice, strTransferQty, strTransferAmt, StrValueDt, AllowOverride, strlang, strdepnat, strCrtdBy, strCrtdDt, strOPRTN)

                    ' On "-1", item 1 of the DAL result becomes the message text; any other status
                    ' only switches the commit off and leaves strerrmsg as it was.
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    Else
                        StrCommitFld = "-1"
                        strerrmsg = strLclRet(1)
                    End If
                    If StrCommitFld = "-1" Then
                        rsltAddres = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strXml)
                        If rsltAddres(0) <> "-1" Then
                            StrCommitFld = "0"
                            strLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage("", "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        End If
                    End If
                    ' Runs on both outcomes: the current dsRtn is serialised and written over the
                    ' pending copy with FnUpdateUnAuth, and its result only lands in StrRet.
                    strScrChangXML = objTDll.FnDSToXML(dsRtn)
                    StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                ElseIf strOPRTN = "MC" Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    Dim stradd As String
                    Dim strupdd As String
                    Dim strAddMsgID As String
                    stradd = objTDll.FnDSToXML(dsRtn)
                    strupdd = objTDll.FnDSToXML(dsRtn)
                    ' Across the nested cases below, strAddMsgID ends as "0" whenever the last
                    ' insert attempt reported anything other than "-1", and stays empty when it
                    ' reported "-1".
                    If _ParentMnuId <> "" Then
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) = "0" Then
                            strLclRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, stradd)
                            If strLclRet(0) = "-1" Then
                                strLclRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, stradd)
                                If strLclRet(0) <> "-1" Then
                                    strAddMsgID = "0"
                                End If
                            Else
                                strAddMsgID = "0"
                            End If
                        Else
                            strLclRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, stradd)
                            If strLclRet(0) <> "-1" Then
                                strAddMsgID = "0"
                            End If
                        End If
                    Else

                        strLclRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, stradd)
                        If strLclRet(0) <> "-1" Then
                            strAddMsgID = "0"
                        End If
                    End If

                    ' The modification goes to the DAL after the pending copy is stored. Its
                    ' status and that of the pending copy (strAddMsgID "0" when it failed) decide
                    ' the message: both done appends P001, else E001 and the change is rolled back.
                    strLclRet = objdal.FuncFAM_sRenewalDetailsMODUPD(strUnqID, StrBrId, strPrdId, StrAccountId, StrNewAcctID, strRenwlQty, strPriceForQty, strTotPrice, strTransferQty, strTransferAmt, StrValueDt, strXml, AllowOverride)
                    ' The pending copy is refreshed from dsRtn after the DAL call, whatever that
                    ' call returned.
                    strScrChangXML = objTDll.FnDSToXML(dsRtn)
                    StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) = "-1" And strAddMsgID <> "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strlang, "MSG"), "")

                    Else
                        strMsgID = "E001"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Error", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                        StrCommitFld = "0"
                        strLclRet(0) = "0"
                    End If

                ElseIf strOPRTN = "A" Then
                    ' *******************************************************************
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' Approval opens its own ReadCommitted transaction. FnApprove runs first, then,
                    ' only when it approves ("1"), FuncFAM_sRenevalAPP. The pending copy is deleted
                    ' only when that call returns "-1".
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"

                    ' FnApprove returns a code in item 0: "1" lets the approval run, while "2",
                    ' "3", "4" and "5" are mapped below to P014, P007, V040 and P008 without
                    ' touching the renewal record.
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, _
                    strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strAppRet(0) = "1" Then


                    ' The DAL gets the screen schema before FuncFAM_sRenevalAPP; strEtries and
                    ' straccflag are passed as the fixed values "N" and "Y".
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    Dim strEtries, straccflag, strCrflag As String

                    strEtries = "N"
                    straccflag = "Y"

                    strLclRet = objdal.FuncFAM_sRenevalAPP(strUnqID, strXml, StrBrId, strPrdId, StrNewAcctID, strNoOfMonths, strInstNum, strLstSchedDate, strMatDate, strRenewalPrd, strRenwlQty, strPriceForQty, strTotPrice, strRenwlFromDate, strRenwlToDate, strAppValueDt, strAppTransferAmt, strdepnat, strDepMat, strtranAmt, strIntrDt, AllowOverride, strEtries, straccflag, strOPRTN, "")
                    '***********************************************************************
                    If strLclRet(0) = "-1" Then
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    End If
                    ' After a successful approval strLclRet holds FnDeleteUnAuth's status, so P003
                    ' needs both calls to report "-1"; otherwise E014 is chosen and StrCommitFld
                    ' "0" makes Finally roll the approval back.
                    If strLclRet(0) = "-1" Then
                        strMsgID = "P003"
                    Else
                        strMsgID = "E014"
                        StrCommitFld = "0"
                    End If
                Else
                    ' In these outcomes StrCommitFld stays "-1", so Finally commits whatever
                    ' FnApprove did. For code "2", strLclRet(0) is forced to "-1" so the caller
                    ' sees success together with P014.
                    If strAppRet(0) = "2" Then
                        strMsgID = "P014"
                        strLclRet(0) = "-1"
                    ElseIf strAppRet(0) = "3" Then
                        strMsgID = "P007"
                    ElseIf strAppRet(0) = "4" Then
                        strMsgID = "V040"
                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                    End If
                End If
                    ' The message id chosen in either branch is appended with its resource text in
                    ' the user's language, under the PROCESS category even for E014.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "PROCESS", objTheDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                End If
                ' Reject path, tested after the If chain so it runs for tag R alone. No
                ' transaction is begun here: the reject is committed or rolled back directly, and
                ' this branch returns StrRet rather than strLclRet. Finally still runs after the
                ' Return; StrCommitFld is still "-1", so it calls commit again before closing the
                ' connection.
                If strOPRTN = "R" Then
                    Dim xmlstr As String
                    xmlstr = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objdal.FnRejectRenewal(strUnqID, StrBrId, strPrdId, StrNewAcctID, xmlstr)
                    ' Here a "-1" from FnRejectRenewal leads to E001 and rollback, while any other
                    ' status deletes the pending records for this key, reports P004 and sets
                    ' StrRet(0) to "-1".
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
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If
                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                '*******************************************************************
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

            Catch Exp As Exception
                ' Marking the call as failed before rethrowing makes the Finally block roll back
                ' instead of commit.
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
        '******************************************************************
        'Purpose:FnChkChildApproval of WELNONO OM
        'Inputs:strUnqID,ds,strLclRet
        'Returns: dataset
        'Calls:
        'Created on 1 NOv 07
        '******************************************************************

        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            ' Runs the child-approval check for the account in ds and reports through the ByRef
            ' strLclRet rather than a return value: when the check returns "0", strLclRet(0)
            ' becomes "0" and strLclRet(1) collects all messages. ds must hold CUS_tCusMst and
            ' CUS_tShrAcctMst with a row each, and ColnEntVar and strlang must already be filled
            ' by an earlier parse on this instance.
            Dim intRowcount, intx As Integer
            Dim Dsmsg As DataSet
            Try
                Dim strAcctID, strApprvdDTTime, strWOMsg As String
                Dim rsltCusChk(2) As String


                ' The check is dated with the session business date from evBusnsDt, not with the
                ' event time.
                strApprvdDTTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt") 'Session Business date

                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

                rsltCusChk = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strApprvdDTTime)


                ' A failed earlier step seeds strerrmsg with its own message, so the check's
                ' messages are appended after it instead of starting a new list.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                Dsmsg = New DataSet
                If rsltCusChk(0) = "0" Then
                    Dsmsg = objTDll.FnXMLToDS(rsltCusChk(1), "")
                    ' Each returned row carries ERRORNO and VALUE: the resource text for ERRORNO
                    ' gets VALUE substituted by FnAssgnMsgParam and is appended as an ERROR
                    ' message, so two rows give two messages in strLclRet(1). The upper bound is
                    ' the count minus 1, so an empty table skips the loop.
                    intRowcount = Dsmsg.Tables(0).Rows.Count - 1
                    For intx = 0 To intRowcount
                        strLclRet(0) = rsltCusChk(0)
                        strerrmsg1 = objTDll.FNReadResource(Dsmsg.Tables(0).Rows(intx).Item("ERRORNO"), strlang, "MSG")
                        strWOMsg = clsXMLMessage.FnAssgnMsgParam(Dsmsg.Tables(0).Rows(intx).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, Dsmsg.Tables(0).Rows(intx).Item("ERRORNO"), "ERROR", strWOMsg, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch
                Throw
            End Try
        End Function
#End Region
#Region "Grid Display functions"


        '******************************************************************
        'Purpose:FnFetchFrmDB of WELNONO OM
        'Inputs:strXml,AllowOverride
        'Returns: dataset
        'Calls:
        'Created on 1 NOV 07
        '******************************************************************


        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            ' Loads data into dsRtn for the screen, branching on strOPRTN: M and V read the saved
            ' renewal, N prepares a new one with a generated account id, and U restores the
            ' pending copy. It opens a connection but begins no transaction, and its Finally block
            ' only closes that connection. It returns StrRet with the status in item 0 and the
            ' outgoing XML in item 1.
            Dim ValueString As String
            Dim strDepREln, strLnRef, strLnID, strDepMat As String

            Dim intRowcount, intAccCharge, intGrdCount, intx As Integer
            Dim strRenwAmt, strRenwQty, strPricQty, strNoOfMonths, strLstSchedDate As String
            Dim dsData, dsGrdCusLnkDtls, dsCnt As DataTable

            Try
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
                strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
                StrAccountId = dsRtn.Tables(0).Rows(0).Item("AccountID")
                strLnID = dsRtn.Tables(0).Rows(0).Item("NewAcctID")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AccountID")
                strTblName = dsRtn.Tables(0).TableName
                StrDispFld = dsRtn.Tables(0).Rows(0).Item("BrId") 'Display field value of the maintable 

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Modify request: an empty NewAcctID ends the call early with P020. Otherwise the
                ' saved renewal is read, and a record whose Approve flag is "Y" is refused with
                ' its own P020 message.
                If strOPRTN = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    If strLnID = "" Then
                        strLclRet(0) = "0"
                        strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Select NewAccount ID</MSGVALUE></Process></ERRMSG>"
                        objtxn.FuncCommitTransaction(strUnqID)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                    StrRet = objdal.FuncFAM_sMODRenewal(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                    If dsAdd.Tables(0).Rows(0).Item("Approve") = "Y" Then
                        strLclRet(0) = "0"
                        strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Modified</MSGVALUE></Process></ERRMSG>"
                        objtxn.FuncCommitTransaction(strUnqID)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return strLclRet
                    End If
                    ' Stored columns map onto screen columns of the same name, except RenewalQty
                    ' to TransferQty and RenevalAmt to TransferAmt; the DAL's XML must contain a
                    ' table named "table".
                    dsRtn.Tables(0).Rows(0).Item("NewAcctID") = dsAdd.Tables("table").Rows(0).Item("NewAcctID")
                    dsRtn.Tables(0).Rows(0).Item("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                    dsRtn.Tables(0).Rows(0).Item("PriceForQty") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                    dsRtn.Tables(0).Rows(0).Item("TotalPrice") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")
                    dsRtn.Tables(0).Rows(0).Item("TransferQty") = dsAdd.Tables("table").Rows(0).Item("RenewalQty")
                    dsRtn.Tables(0).Rows(0).Item("TransferAmt") = dsAdd.Tables("table").Rows(0).Item("RenevalAmt")
                    dsRtn.Tables(0).Rows(0).Item("ValueDt") = dsAdd.Tables("table").Rows(0).Item("ValueDt")

                    StrRet(0) = "-1"
                ElseIf strOPRTN = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")


                    dsRtn.Tables(0).Rows(0).Item("NewAcctID") = FnGetAutoNum(strUnqID, strPrdId, StrBrId)
                    StrRet = objdal.FuncFAM_sSelRenewalDetails(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)

                    dsAdd = New DataSet
                    dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                    dsRtn.Tables(0).Rows(0).Item("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                    dsRtn.Tables(0).Rows(0).Item("PriceForQty") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                    dsRtn.Tables(0).Rows(0).Item("TotalPrice") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")
                    StrRet(0) = "-1"

                ElseIf strOPRTN = "U" Then
                    ' Pending-copy request: the unauthorised record keyed by HDU_PK_ID is fetched,
                    ' and its first cell is itself the saved screen XML, which replaces dsRtn
                    ' whole. HDU_PK_ID is written back so the returned dataset carries the key
                    ' that was asked for.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    dss = objTDll.FnXMLToDS(strLclRet(1), "")
                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ' Following lines added to return the record status of the user modify record for changed record
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, _
                    strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    Dim dsnew As New DataSet
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If Ret(0) = "0" Then
                        StrRet(0) = Ret(0)
                        StrRet(1) = Ret(1)
                        Return StrRet
                    ElseIf Ret(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        End If
                        If strLnID = "" Then
                            StrRet(0) = "0"
                            strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Select NewAccount ID</MSGVALUE></Process></ERRMSG>"
                            objtxn.FuncCommitTransaction(strUnqID)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return StrRet
                        End If

                        StrRet = objdal.FuncFAM_sMODRenewal(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)
                        dsAdd = New DataSet
                        dsAdd = objTDll.FnXMLToDS(StrRet(1), "")
                        If dsAdd.Tables(0).Rows(0).Item("Approve") = "N" Then
                            StrRet(0) = "0"
                            strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Viewed</MSGVALUE></Process></ERRMSG>"
                            objtxn.FuncCommitTransaction(strUnqID)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            Return StrRet
                        End If
                        dsRtn.Tables(0).Rows(0).Item("NewAcctID") = dsAdd.Tables("table").Rows(0).Item("NewAcctID")
                        dsRtn.Tables(0).Rows(0).Item("Qty") = dsAdd.Tables("table").Rows(0).Item("Qty")
                        dsRtn.Tables(0).Rows(0).Item("PriceForQty") = dsAdd.Tables("table").Rows(0).Item("PriceForQty")
                        dsRtn.Tables(0).Rows(0).Item("TotalPrice") = dsAdd.Tables("table").Rows(0).Item("TotalPrice")
                        dsRtn.Tables(0).Rows(0).Item("TransferQty") = dsAdd.Tables("table").Rows(0).Item("RenewalQty")
                        dsRtn.Tables(0).Rows(0).Item("TransferAmt") = dsAdd.Tables("table").Rows(0).Item("RenevalAmt")
                        dsRtn.Tables(0).Rows(0).Item("ValueDt") = dsAdd.Tables("table").Rows(0).Item("ValueDt")


                        StrRet(0) = "-1"

                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                    End If
                End If

                ' evTaskName is set to ChkLstBoxLoad before serialising, so every return that
                ' reaches this point carries that task name; the early returns above do not.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch Exp As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try

        End Function
        '******************************************************************
        'Purpose:FnDeleteFrmDB of WELNONO OM
        'Inputs:strXml,AllowOverride
        'Returns: dataset
        'Calls:
        'Created on 1 NOv 07
        '******************************************************************


        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Deletes a renewal record. Unlike the other entry points it reads the event variables
            ' itself rather than through FnAssgnEvToStr, and its local StrRet and strScrMnVal hide
            ' the fields of the same names. The record is checked first with
            ' FuncFAM_sRenewaldeleteCheck, and an Approve flag of "Y" stops the call with P020.
            Dim strLnID As String
            Dim strAcctappbrcode As String
            Try
                Dim strCrflag, strRtn, stropbrcode As String
                Dim isValid As Boolean
                Dim StrRet(2) As String
                Dim strHistTab As String
                Dim strScrMnVal As String
                Dim strTransId, strMemNo, strEntry, strSubAcctID, strApprvFlg, strCustFullNm, strCusID, strCusScreenCtrl, ScrCtrlval As String
                Dim strDepAcctID, strPrefix, strSuffix, strnum As String
                Dim tstamp, valchng, newval As String

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrMnuId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strMemNo = objBSyGen.FnRtnEntColValue(ColnEntVar, "evLogDt") ' not required ( just to move along with the input XML )
                strLogDtTime = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                StrOprBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                strlang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrBrId = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Example: "U1" + "M9" + "12 30" gives "U1M912 30"; spaces are kept here, whereas
                ' FnAssgnEvToStr would give "U1M91230" for the same values.
                strUnqID = strUsrID + StrMnuId + strLogDtTime

                strconn = objBConfg.GetCnStr
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("PrdID") + "|" + dsRtn.Tables(0).Rows(0).Item("AccountID")

                ' The incoming XML is also parsed into ds, and strXml is replaced by that
                ' dataset's serialisation.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                strHistTab = "INT_tAcctMst"
                StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
                strPrdId = dsRtn.Tables(0).Rows(0).Item("PrdID")
                StrAccountId = dsRtn.Tables(0).Rows(0).Item("AccountID")
                ' The check's XML must carry the Approve flag in the first row of its first table.
                StrRet = objdal.FuncFAM_sRenewaldeleteCheck(strUnqID, StrBrId, strPrdId, StrAccountId, AllowOverride)

                DsSel = New DataSet
                DsSel = objTDll.FnXMLToDS(StrRet(1), "")

                If DsSel.Tables(0).Rows(0).Item("Approve") = "Y" Then
                    StrRet(0) = "0"
                    strerrmsg = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Approved records Cannot Be Deleted</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    StrRet(0) = "0"
                    Return StrRet
                End If
                strLclRet = objdal.FnDeleteRenewal(strUnqID, StrBrId, strPrdId, StrAccountId)

                ' Here a "-1" from FnDeleteRenewal leads to E001 and rollback, while any other
                ' status removes the pending records for this key, reports P002 and commits.
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "Error", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)

                Else
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "Process", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region
#Region "Commented Validations"

        '******************************************************************
        'Purpose: Function to assign description value(Not used)
        'Inputs: ds 
        'Returns:(Not used)
        'Calls:
        'Created on 14 jan 07
        '******************************************************************


        Private Function FnAssignDescrFlds(ByVal ds As DataSet)
            ' Looks up the descriptions for StrBrId and strSellerCode and copies BrName and
            ' SellerCode from the first returned row into the DBrID and DSellerCode columns;
            ' nothing changes unless FnGetDesc reports "-1".
            Dim dsSellDesc As DataSet
            Dim strrst() As String
            Try
                dsSellDesc = New DataSet
                strrst = objdal.FnGetDesc(strUnqID, StrBrId, strSellerCode)
                If strrst(0) = "-1" Then
                    dsSellDesc = objTheDll.FnXMLToDS(strrst(1), "")
                    If Not ds.Tables("FAM_tMasterCreation").Columns.Contains("DBrID") Then
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DBrID")
                        ds.Tables("FAM_tMasterCreation").Columns.Add("DSellerCode")
                    End If
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DBrID") = dsSellDesc.Tables(0).Rows(0).Item("BrName")
                    ds.Tables("LON_tInstEnt").Rows(0).Item("DSellerCode") = dsSellDesc.Tables(0).Rows(0).Item("SellerCode")
                End If
            Catch Exp As Exception
                Throw
            End Try
        End Function
        '******************************************************************
        'Purpose: Function to Fetch the listitem values
        'Inputs:
        'Returns:
        'Calls:
        'Created on 10 jan 2007
        '******************************************************************


        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            ' Returns the XML of a list-item dataset for strPurpose. Only LCharge passes a
            ' parameter, @P_PrdID taken from CUS_tShrAcctMst, and a null PrdID or an empty table
            ' sends "Manual". Other purposes pass empty name and value collections. The connection
            ' keyed by strUnqID is opened for the lookup and closed in Finally.
            Try
                Dim colnval As New Collection
                Dim ColnName As New Collection

                Dim rsltLstItm As New DataSet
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

                    ColnName.Add("@P_PrdID")
                    colnval.Add(strPrdId)

                End If
                ObjWELNONO.FuncInitComp() ''Instantiating the  component class
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colnval, ColnName)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)
                Return FnRtnListItem
            Catch Exp As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        '******************************************************************
        'Purpose: Function for while on event of control
        'Inputs: xmlstr,ctrlname,Eventname,AllowOverride
        'Returns: String
        'Calls:
        'Created on 10 jan 2007
        '******************************************************************


        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            ' Handles a screen control event named by ctrlname and returns strLclRet with a status
            ' and the updated XML. TXTConstCode validates the constitution code, CBOCustomerType
            ' only rebuilds the control rules, and TXTPrdID validates the product, fills the
            ' repatriation and share-type fields and builds the charge list. Each rebuild calls
            ' FntaskMember, which replaces TBLOMTASK, and then Fntask, which appends to it.
            Try
                Dim intForLoop As Integer
                Dim strMsgOut, strjointholding As String
                Dim objval, strConstcode, ValueString As String
                Dim rsltAcctCount As String()
                Dim strITDL, strHPN, strOAB, strpriamt As String

                Dim Ret(2) As String

                Dim dsChk As New DataSet
                ' The status starts at "-1"; only the two validation failures below set it to "0",
                ' each with a V002 message.
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                Dim obj As Object
                obj = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                Dim typ As String
                ' A ConstType of "Individual" selects rule set "I" and any other value selects
                ' "O"; the rules shown depend on that choice and on CustomerType being "Member" or
                ' "Non Member".
                If obj <> "" And ctrlname = "TXTConstCode" Then
                    strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, obj)
                    If strLclRet(0) = "-1" Then
                        dsChk = objTDll.FnXMLToDS(strLclRet(1), "")
                        If dsChk.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            typ = "I"
                        Else
                            typ = "O"
                        End If
                        dsRtn.Tables("TBLOMTASK").Rows(0).Item("ConstypeHdn") = dsChk.Tables(0).Rows(0).Item("ConstType")
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If
                        Fntask(dsRtn, "", typ)
                    Else
                        strtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        ' The V002 resource text gets the screen caption of the failing field
                        ' substituted in, so the message names the control the user sees.
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, strtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsgOut = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgOut, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                ' A change of customer type always rebuilds with the individual rule set "I".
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
                        Dim dsHasRepatt As New DataSet

                        dsHasRepatt = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                        If dsHasRepatt.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsHasRepatt.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLOMTASK").Rows(0).Item("ShrType") = dsHasRepatt.Tables(0).Rows(0).Item("PrdShrtDesc")
                            If dsRtn.Tables("TBLOMTASK").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                typ = "I"
                            Else
                                typ = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem", "")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem", "")
                            End If
                            Fntask(dsRtn, "", typ)
                        End If
                        ' Charge ids are fetched only after the product has been validated; unless
                        ' item 0 equals -1, ChargeId keeps its current value.
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            ' Charge ids are joined with "|", with no trailing separator, and
                            ' replace the existing ChargeId text. Rows C1, C2 and C3 give
                            ' "C1|C2|C3".
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                ' The single-row test is also covered by the last-row test, since
                                ' one row is always the last; neither case gets a trailing "|".
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") + dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") + (dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|")
                                End If
                            Next
                        End If
                        strLclRet(0) = "-1"
                    Else
                        strtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, strtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsgOut = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsgOut, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If
                ' Item 1 is overwritten with the full outgoing XML, so on a V002 failure the
                ' message travels inside that XML rather than on its own.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Appends one TBLOMTASK row per control of the individual-details group (education through
        ''' the dependent grid), with flags in the order enable, visible, read-only, row-hide,
        ''' clear. strmode "U" or "H" means read-only, and "AM" first adds rows for TXTConstCode and
        ''' TXTPrdID. Editable with strCons "I" gives y,y,n,n, editable otherwise gives n,n,n,y,
        ''' read-only "I" gives n,y,y,n and read-only otherwise gives n,n,y,y. ds is changed in
        ''' place and no return value is set.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet

            Dim blnGrpSign As Boolean = False
            Try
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
                If strmode <> "ReadOnly" Then
                    'Only individual records 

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

            Catch Exp As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Drops and recreates TBLOMTASK with the seven string columns CTLID to FOCUSTOCTRL, so any
        ''' rows or extra columns written into it earlier are discarded; the table must already
        ''' exist, because DataTableCollection.Remove throws for an unknown name. The first row
        ''' added here stays blank, because every FnTaskGroup call below appends a row of its own.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

            Dim blnGrpSign As Boolean = False
            Dim DRW As DataRow
            Dim dccol As DataColumnCollection
            Try

                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")

                DRW = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(DRW)
                dccol = ds.Tables("TBLOMTASK").Columns
                With dccol
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With

                ' "Mem" shows the member-account controls and "NonMem" hides their rows whatever
                ' the mode; any other value leaves only the blank row.
                Dim strMemDet As String
                strMemDet = ""
                If strCusType = "Mem" Then
                    strMemDet = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strMemDet = "HideMemDet"
                Else
                    strMemDet = ""
                End If

                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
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
                        ' The repatriation controls follow CUS_tShrAcctMst.WhetherRepatriate:
                        ' "Yes" shows them, and any other value, such as "No", sets ROWHIDE "y"
                        ' for TXTPlaceOfLanding and the other five.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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

                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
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
                    ' In the hide case enable stays "y" while visible is "n" and row-hide is "y";
                    ' LBLAcctID and CBOWhetherRepatriate are also marked read-only.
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

            Catch Exp As Exception
                Throw
            End Try

        End Function
#Region "        Sequence Number Generator "
        ''' <summary>
        ''' Schema passed to every FuncGetXMLString parse in this class and copied to objBL or
        ''' objdal before their calls.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property

        ''' <summary>
        ''' Caption XML used to find field captions for the V002 messages, and copied to objBL in
        ''' the MC, M, N and V paths.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the next value of the sequence named by Purpose. When GetCurrentValue returns
        ''' "", the sequence is first initialised with a fixed set of arguments and the value is
        ''' taken with strPrefx and strSuffx; otherwise GetNextValue receives strlocation instead.
        ''' Either way, the Value column of the first row of the XML reply is returned.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

            Try
                Dim strChkExist, strNewValue As String

                With objseq
                    strChkExist = .GetCurrentValue(strUnqID, Purpose)
                    If strChkExist = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strNewValue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                        Return objTDll.FnXMLToDS(strNewValue, "").Tables(0).Rows(0).Item("Value")
                    End If
                    strNewValue = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(strNewValue, "").Tables(0).Rows(0).Item("Value")
                End With

            Catch
                Throw
            End Try
        End Function
#End Region
        ''' <summary>
        ''' Writes one control rule into TBLOMTASK. With IsNewDataRow True a row is appended and
        ''' filled; otherwise the last existing row is overwritten, and an empty table gives index
        ''' -1, which throws. Example: 3 rows give currRowIndx 2, which becomes 3, and since a Count
        ''' of 3 is at most 3 a fourth row is added and filled. The table needs the seven columns
        ''' that FntaskMember creates.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Dim currRowIndx As Integer
            Dim dr As DataRow
            Try
                currRowIndx = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    currRowIndx = currRowIndx + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= currRowIndx Then
                        dr = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("CTLID") = CtlID
                ' Comparing with Nothing tests for the Char default (code zero), so only an
                ' omitted flag is written as ""; callers pass one-letter strings such as "y",
                ' which convert to Char, and an empty FocusToCtlID also counts as Nothing.
                If Not (yRnEnable = Nothing) Then
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("ENABLE") = ""
                End If
                If Not (yRnVisible = Nothing) Then
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("VISIBLE") = ""
                End If
                If Not (yRnReadOnly = Nothing) Then
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("READONLY") = ""
                End If
                If Not (yRnRowHide = Nothing) Then
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("ROWHIDE") = ""
                End If
                If Not (yRnClearCtl = Nothing) Then
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("CLEARCTL") = ""
                End If
                If Not (FocusToCtlID = Nothing) Then
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(currRowIndx).Item("FOCUSTOCTRL") = ""
                End If

            Catch
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Takes the next value of sequence strPurpose for branch strBrID and writes it back with
        ''' SetNextValue; when that reply's Changed is not "0", its Value is returned instead of the
        ''' one first read. A reply with no table or no row falls out of the With block, and the
        ''' function returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Dim rsltSeq As New DataSet
            Dim dsupdLon As New DataSet
            Try

                Dim strautono As String
                With objseq
                    rsltSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If rsltSeq.Tables.Count > 0 Then
                        If rsltSeq.Tables(0).Rows.Count > 0 Then
                            strautono = rsltSeq.Tables(0).Rows(0).Item("Value")
                            dsupdLon = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strautono, strPurpose, "", strBrID), "")
                            If dsupdLon.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strautono = dsupdLon.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strautono
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function
#Region " AutoNumber Generation "

        '******************************************************************
        'Purpose: Function to fetch auto generation number
        'Inputs:strUnqID,strPurpose,strBrId
        'Returns:strautono
        'Calls:
        'Created on 10 NOv 07
        '******************************************************************

        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrId As String)
            ' Reads the next value of sequence strPurpose for branch strBrId without the
            ' SetNextValue step of FnSetAutoNum; FnFetchFrmDB calls it with the product id as the
            ' purpose. With no rows the function returns Nothing.
            Dim rsltSeq As New DataSet
            Dim dsupdLon As New DataSet
            Try

                Dim strautono As String
                With objseq
                    rsltSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrId), "")
                    If rsltSeq.Tables(0).Rows.Count > 0 Then
                        strautono = rsltSeq.Tables(0).Rows(0).Item("Value")
                        Return strautono
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Adds audit and approval columns to the ITEMDET table of strAddsXml and returns it in
        ''' attribute format. For NC, GC and A, a "0" from FnChkApprv stamps an automatic approval
        ''' (LSTAPPRVDBY "Auto", APPROVE "Y"); otherwise NC and GC mark the item as pending (APPROVE
        ''' "N", SENDTOEDIT "Y"), while A still sets APPROVE "Y". MC stamps only the modifier and
        ''' date. CRTDBY and CRTDDT are set for every operation.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim strLclRet(2) As String
            Try
                ds = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strLclRet(0) = "0" Then
                        FnAssignToDS(ds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(ds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(ds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(ds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(ds, "SENDTOEDIT", "N", "ITEMDET")

                    Else
                        ' Empty values here only create the column, because FnAssignToDS skips
                        ' writing "", so LSTAPPRVDBY, LSTAPPRVDDT and REJECT stay DBNull on a
                        ' newly added column.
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
                    strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strLclRet(0) = "0" Then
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

                FnAssignToDS(ds, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(ds, "CRTDDT", AccessdDt, "ITEMDET")
                FnAssignAddsToDS = objTDll.FnXMLInAttrFrmt(ds)
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sets column ItmName in a table of DSet. TblNumber is a String, so Tables looks the table
        ''' up by name, such as "ITEMDET". A missing column is added as String and every row
        ''' receives ItmVal; an empty ItmVal writes nothing and leaves DBNull.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim RowCounter As Integer
            Try

                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then    ' checks we;ther column already there or not  
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For RowCounter = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then
                            DSet.Tables(TblNumber).Rows(RowCounter)(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(inti)(ItmName) = ItmVal.ToString
                    End If
                End If
            Catch Exp As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds ItmName as a String column to the first table and sets it on row 0; Columns.Add
        ''' throws DuplicateNameException when the column already exists, and an empty table makes
        ''' Rows(0) throw.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
            Catch Exp As Exception
                Throw
            End Try
        End Function

        '******************************************************************
        'Purpose: Function to fetch validate approval
        'Inputs:strItmName,strItmVal,Othr
        'Returns:
        'Calls:
        'Created on 28 Sept 07
        '******************************************************************


        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            ' Finds the column by scanning the column names, adds it as String only when it is
            ' absent, and then writes strItmVal to every row unless the value is empty. Example:
            ' "Y" on a 3-row table fills all 3 rows, whether or not the column existed before. As
            ' in FnAssignToDS, StrTblNum is a table name.
            Dim RowCounter As Integer
            Dim blnAppFlg As Boolean = False
            Try


                For RowCounter = 0 To DSet.Tables(StrTblNum).Columns.Count - 1    ' checks we;ther column already there or not 
                    If DSet.Tables(StrTblNum).Columns.Item(RowCounter).ColumnName = strItmName Then
                        blnAppFlg = True
                        Exit For
                    End If
                Next
                If Not blnAppFlg Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If
                For RowCounter = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If strItmVal <> "" Then
                        DSet.Tables(StrTblNum).Rows(RowCounter)(strItmName) = strItmVal.ToString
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
