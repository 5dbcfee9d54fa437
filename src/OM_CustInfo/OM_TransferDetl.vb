' Serves a transfer-detail screen whose requests arrive as screen XML. Each public entry point
' first runs FnAssgnEvToStr, which parses the XML, copies event values (menu, user, time,
' language, operation tag, branch) into fields and builds the strUnqID connection key, and then
' opens a connection under that key. FnSetToDB, FnFetchFrmDB and FnDeleteFrmDB branch on the
' operation tag; the two writers do their work in one ReadCommitted transaction and commit or roll
' back at the end according to the step results. FnCallFrmUIEvent answers control events by
' validating codes and filling the TBLOMTASK table through FntaskMember, Fntask and FnTaskGroup,
' and that table tells the screen how to show each control. Most methods return a string array:
' element 0 is a status code, where "-1" means success, and element 1 is the screen XML rebuilt
' with the messages gathered in strerrmsg. StrRet, strMsgID and strLclRet are fields and keep
' their values from one call to the next on the same instance.
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage
Imports DAL_CustInfo

Namespace OM_CustInfo
''' <summary>
''' Public methods write shared fields such as strUnqID, ds, dsRtn and strerrmsg, so two calls
''' running at the same time on one instance would read and overwrite each other's values.
''' </summary>
Public Class OM_TransferDetl

    ''' <summary>
    ''' objUnAuth and objuna (declared below) are two separate TTUnAuthorized instances, and
    ''' FnSetToDB's MC path uses both. Every call to either one passes strUnqID, so both work on the
    ''' connection opened under that key.
    ''' </summary>
    Private objUnAuth As New TTUnAuthorized
    Private objBbkConfig As New CBS_Config
    Private objBL As New clsBL_CustomerMaster
    Private objdraft As New DAL_Draft
    Private objdal As New clsDAL_TransferDetl
    Private ObjWELNONO As New clsWELNONO
    Private objTDll As New StrManip
    Private objWELNONOGEN As New clsWELNONOGEN
    Private objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Holds the connection and transaction of each request, looked up by strUnqID. Each public
    ''' method that opens a connection also closes it, and FnSetToDB and FnDeleteFrmDB roll back in
    ''' their Finally blocks if a transaction is still marked open.
    ''' </summary>
    Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; its results come back
    ''' as XML whose first row holds the value.
    ''' </summary>
    Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Private objuna As New TTUnAuthorized
    Private objadd As New DAL_Address
    Private dset As New DataSet

    Private dsRtn As New DataSet
    Private dsBy As New DataSet
    ''' <summary>
    ''' Event variable collection passed to FuncGetXMLString along with the screen XML.
    ''' FnRtnEntColValue later reads event values such as evMnuId and evOprtnTag from it, and
    ''' FnChngEntColValues writes evTaskName into it before a reply is built.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private ds As New DataSet
    Private DsSel As New DataSet
    Private dss As New DataSet
    Private dsdraft As New DataSet
    Private dsChrgTmp As New DataSet
    Private dsnew As New DataSet
    Private DsObj As New DataSet
    Private _ParentMnuId As String
    ''' <summary>
    ''' Screen schema set by the caller through ScrXmlSchema. Every parse of screen XML in this
    ''' class passes it, and FnSetToDB and FnFetchFrmDB hand it on to objdal and objBL.
    ''' </summary>
    Private _ScrXmlSchema As String
    Private _ParentXML As String
    Private dsAddRef As New DataSet
    Private strScrChangXML As String
    Private dsAdd As New DataSet
    Private dsDesc As New DataSet
    Private dssnew As New DataSet
    Private dssupd As New DataSet
    Private dsreturn As New DataSet
    Private DRW As DataRow
    Private dradd As DataRow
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
    ''' Commit flag for FnSetToDB and FnDeleteFrmDB. Each method sets it to "-1" at the start, any
    ''' failing step sets it to "0", and no later step sets it back, so a single failure decides the
    ''' rollback at the end.
    ''' </summary>
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
    ''' <summary>
    ''' Connection key built in FnAssgnEvToStr from user, menu and date-time; it names the
    ''' connection and the transaction in every data-access call made for the same request.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Key of the record in the queue and draft calls. Its form depends on the method: EmpNo|DEmpNo
    ''' in FnSetToDB, OldBrID alone in FnFetchFrmDB, and BrId|CusID in FnDeleteFrmDB.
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
    ''' <summary>
    ''' Reply pair of FnSetToDB and of parts of FnFetchFrmDB: element 0 is the status and element 1
    ''' the screen XML. Because it is a field, any element a call does not write keeps the value
    ''' from an earlier call on this instance.
    ''' </summary>
    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private strscreenxml As String
    Private StrOprBrId As String
    ''' <summary>
    ''' Holds "Y" from BeginTransaction until a commit or rollback sets it to "N". FnSetToDB's
    ''' Finally block rolls back when it is still "Y", which happens when an exception leaves a
    ''' branch before its commit or rollback.
    ''' </summary>
    Private strtxnflag As String
    Private strScrID As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    Private StrRetLcl(2) As String
    Private strChargeID(2) As String
    Private Ret(2) As String
    Private RetDesc(2) As String
    ''' <summary>
    ''' Status pair returned by most objdal and objuna calls, with element 0 "-1" for success.
    ''' Assigning a call's result replaces the whole array, so later code works on the array that
    ''' the last call returned.
    ''' </summary>
    Private strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems() As String
    Private inti As Integer
    Private IntVald As Integer

    ''' <summary>
    ''' Prepares the screen for first display. It parses the request, checks that a connection can
    ''' be opened under strUnqID, and returns "-1" with the screen XML rebuilt from Me.dsRtn and
    ''' strerrmsg; no path sets any other status.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            ' This local dsRtn hides the field. FnAssgnEvToStr fills the local one, while
            ' FuncGetXMLString and FuncSetXMLString below use Me.dsRtn, which is the dataset sent
            ' back to the screen.
            Dim dsRtn As New DataSet
            Dim oStrRetArr(2) As String
            dsRtn.DataSetName = "DETAIL"

            FnAssgnEvToStr(strXml, ColnEntVar, dsRtn)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, Me.dsRtn, strerrmsg, ScrXmlSchema)
            ' The connection is opened and closed at once with no work between them; tranmode1
            ' keeps the result of the open.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            oStrRetArr(0) = "-1"
            ' The reply is built from the event collection, Me.dsRtn and whatever messages
            ' strerrmsg holds at this point.
            oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, Me.dsRtn, strerrmsg)
            Return oStrRetArr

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
    ''' FnSetToDB overwrites this with the evScrId event value before its branches run, so a value
    ''' the caller set beforehand does not reach the queue calls there.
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
    ''' Parses the request XML into DSOut and loads the event values every other method depends on:
    ''' the connection string, menu, user, date-time, language, operation tag, branch and screen ID.
    ''' It must run before any data-access call, because strUnqID and strconn are set only here. It
    ''' sets no return value, and no caller reads one.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DSOut As DataSet)

        Try
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DSOut, strerrmsg, Me.ScrXmlSchema)
            ' strconn comes from configuration, not from the request, so every request opens its
            ' connection against the configured database.
            strconn = objBbkConfig.GetCnStr

            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId") 'Screen ID
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId") 'User ID who is doing the transaction
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime") 'Approval date Time
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang") 'Language
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag") 'Type  (NC/NF/A/R/MF/MC)
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId") 'Selected Branch
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The key joins user, menu and date-time and then drops every space. For example, user
            ' "AB", menu "M7" and date-time "X 9" give "ABM7X 9", which is stored as "ABM7X9".
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves the transfer according to the operation tag: NC and GC insert it and queue it, MC
    ''' updates it and queues it again, NF and GF insert or update a draft, A approves it and R
    ''' rejects it. Each branch opens a ReadCommitted transaction and ends with a commit or a
    ''' rollback decided by its step results. NC, GC, MC and an early failure in A return at once,
    ''' while the other branches share the reply built at the end. For any other tag no transaction
    ''' starts, and this call does not set StrRet(0).
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        Dim dsOldBr As DataSet
        Dim dsNewBr As DataSet
        Dim dsEmp As DataSet
        Dim dsFetch As DataSet
        Dim DsEduDet As DataSet
        Dim DsDescDet As DataSet
        Dim dsTypes As DataSet
        Dim NoOfRowsGrid As Integer
        Dim intRow As Integer
        Dim intCol As Integer
        Dim IntIdx As Integer
        Dim dsDataSet As DataSet
        Dim adddetl As String
        Dim strval1 As String
        Dim strval2 As String
        Dim ConstVal As String
        Dim Memtype As String
        Dim memtyp As String
        Dim CusVal As String
        Dim StrCusSeq As String
        Dim StrAutoNum As String
        Dim DSEmp_Sins As DataSet
        Dim stritmid As String
        Dim DSBrUpd As DataSet
        Dim DSEmpUpd As DataSet
        Dim StrTransNo As String
        Dim StrTransType As String
        Dim dsnewTrn As String
        Dim AutoId As String
        Dim Constype As String
        Dim consttype As String
        Dim CrAcc As String
        Dim Addrow As Integer
        Dim IntRowAll As Integer
        Dim IntItmArr(10) As String
        Dim IntAddRowAll As Integer
        Dim IntAddRowArr(5) As String
        Dim strapprovexml As String
        Dim dsapprovechange As String
        Dim STRAppFldName As String
        Dim StrAppFldVal As String
        Dim StrAppTblName As String
        Dim StrAppActSlNo As String
        Dim strmessage As String
        Dim dsMsgObj As DataSet
        Dim StrAddDat As String
        Dim StrRefTypID As String
        Dim StrAddArr(5) As String
        Dim StrAddrType As String
        Dim RefDelNo As String
        Dim StrAddID As String
        Dim StrAddRefXml As String
        Dim StrCustID As String
        Dim StrCol As String
        Dim IntCntr As Integer
        Dim IntCnt, InInt As Integer
        Dim strmsgparam1 As String
        Dim Delpkr As String
        Dim StrRejRet As String()

        Dim stroldcustomerid As String
        Dim getphotoname As String

        Try
            DsDescDet = New DataSet
            dsTypes = New DataSet
            dsDataSet = New DataSet
            DsEduDet = New DataSet
            StrCusSeq = "0"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, ScrXmlSchema)

            ' TBLCONTROL and TBLCONTROLDEF must each have a row 0; otherwise these reads throw
            ' before any connection is opened.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("OldBrID")
            Dim Empno As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strTblName = dsRtn.Tables(0).TableName
            ' From here on a connection is open under strUnqID, and the Finally block closes it on
            ' every exit, including the early returns.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            Empno = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            Dim StrToDt As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' The queue key is made of both employee numbers. For example, EmpNo "E5" and DEmpNo
            ' "D5" give "E5|D5".
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0).Item("DEmpNo")
            Dim stredit As String = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' The branch is fixed at "1" here, replacing the evBrId value that FnAssgnEvToStr
            ' stored, so every queue call in this method uses branch "1".
            StrOprBrId = "1"

            ' NC and GC queue the record under the parent menu only when FnFetchFrmUnAuth reports
            ' it absent ("0"). The transfer is then saved through FnEmp_sInstrans, and the work is
            ' committed only when that save and any queue insert return "-1".
            If strOPRTN = "NC" Or strOPRTN = "GC" Then

                ' The queued XML comes from ds, the copy parsed in FnAssgnEvToStr, while
                ' FnEmp_sInstrans below receives the XML of dsRtn.
                strXml = objTDll.FnDSToXML(ds)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"

                If ParentMnuId <> "" Then
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId, Empno, stredit, StrToDt, strXml)
                        If Ret(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If
                End If
                Dim scrstr As String = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnEmp_sInstrans(strUnqID, Empno, scrstr)
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If

                ' NC and GC return here and skip the shared reply at the end. strtxnflag is
                ' already "N", so the Finally block only closes the connection.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                Dim StrXmlStr As String
                Dim Apprvstr As String
                ' Unlike NC, MC queues and updates using the XML of dsRtn.
                StrXmlStr = objTDll.FnDSToXML(dsRtn)
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"

                If ParentMnuId <> "" Then
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    strLclRet = objUnAuth.FnFetchFrmUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId)

                    If strLclRet(0) = "0" Then
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, ParentMnuId, strScrMnVal, StrOprBrId, Empno, strCrtdBy, StrToDt, StrXmlStr)

                        If strLclRet(0) = "-1" Then
                            strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, Empno, strCrtdBy, StrToDt, StrXmlStr)

                            If strLclRet(0) <> "-1" Then
                                Apprvstr = "0"
                            End If
                        Else
                            Apprvstr = "0"
                        End If
                    Else
                        strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, Empno, strCrtdBy, StrToDt, StrXmlStr)

                        If strLclRet(0) <> "-1" Then
                            Apprvstr = "0"
                        End If
                    End If
                Else
                    strLclRet = objUnAuth.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, Empno, strCrtdBy, StrToDt, StrXmlStr)

                    If strLclRet(0) <> "-1" Then
                        Apprvstr = "0"
                    End If
                End If

                ' FnUpdateTrans runs whatever the queue inserts returned; the decision to commit
                ' is made only afterwards.
                strLclRet = objdal.FnUpdateTrans(strUnqID, Empno, StrXmlStr)
                ' Apprvstr starts unassigned and is set only on failure, and an unassigned string
                ' does not equal "0". The commit therefore needs FnUpdateTrans to return "-1" and
                ' no queue insert to have failed.
                If strLclRet(0) = "-1" And Apprvstr <> "0" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            ElseIf strOPRTN = "NF" Then

                ' NF saves a new draft of dsRtn's XML under this menu and key. StrDispFld is
                ' assigned only in FnDeleteFrmDB, so here it holds whatever an earlier call on
                ' this instance left in it.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(dsRtn)

                strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                ' The message and the commit read the same flag in two separate checks, so the
                ' success message P005 always goes with a commit and E001 with a rollback.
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

            ElseIf strOPRTN = "GF" Then
                ' GF updates the draft identified by strPKID (TBLCONTROLDEF.HDU_PK_ID), using the
                ' XML of ds rather than dsRtn.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"
                strscreenxml = objTDll.FnDSToXML(ds)

                strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)

                If strLclRet(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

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

            ElseIf strOPRTN = "A" Then
                Dim Str_Date As String
                ' strPKID is read again from TBLCONTROLDEF, and FnDelAuthRec runs on it before the
                ' approval; the result of FnDelAuthRec is not part of the commit decision.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"
                objdal.FnDelAuthRec(strUnqID, strPKID)

                Dim Scrxml As String
                Scrxml = objTDll.FnDSToXML(dsRtn)
                ' The result of FnAppTrans stays in strLclRet and feeds the later steps: code "2"
                ' tests it, and in code "1" FnChkChildApproval receives it.
                strLclRet = objdal.FnAppTrans(strUnqID, Empno)

                strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                ' FnApprove codes: "1" runs the full approval below. "2" appends P003 when
                ' FnAppTrans approved the transfer, then P014, and leaves StrCommitFld unchanged.
                ' "3" and "5" append P007 and P008 and force a rollback. "4" runs only the child
                ' check and the queue deletion.
                If strAppRet(0) = "1" Then

                    Dim dsAppOldViw As New DataSet

                    ' strAppRet(1) is XML whose first table has a row 0 with the stored screen XML
                    ' in column 0 and approval fields in the other columns. dsnew starts as a copy
                    ' of that stored screen. Every column from index 1 on is then written into
                    ' each row of CUS_tCusMst, and the column is added when it is missing. For
                    ' example, columns (xml, LSTAPPRVDBY, LSTAPPRVDDT) add or fill two columns.
                    dssupd = objTDll.FnXMLToDS(strAppRet(1))

                    dsAppOldViw = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0))

                    dsnew = dsAppOldViw.Copy()
                    For IntIdx = 1 To dssupd.Tables(0).Columns.Count - 1
                        FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(IntIdx).ToString, dssupd.Tables(0).Rows(0)(IntIdx), "CUS_tCusMst")
                    Next IntIdx

                    ' Detail_GrdXml holds a grid as XML inside one cell. The XML is parsed,
                    ' converted to element format and parsed again so that its table can be
                    ' renamed ITEMDET. The approval columns are then added to every grid row, and
                    ' the grid is written back in attribute format. An empty cell, or a grid with
                    ' no table or no rows, is left as it is.
                    Dim DSGrdCmbXml As Object = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                    If DSGrdCmbXml <> "" Then
                        DsDescDet = objTDll.FnXMLToDS(DSGrdCmbXml)

                        If DsDescDet.Tables.Count > 0 Then
                            If DsDescDet.Tables(0).Rows.Count > 0 Then

                                DSGrdCmbXml = objTDll.FnXMLInEltFrmt(DsDescDet)
                                DsDescDet = objTDll.FnXMLToDS(DSGrdCmbXml)
                                DsDescDet.Tables(0).TableName = "ITEMDET"

                                For IntIdx = 1 To dssupd.Tables(0).Columns.Count - 1
                                    FnAssignToDSApp(DsDescDet, dssupd.Tables(0).Columns(IntIdx).ToString, dssupd.Tables(0).Rows(0)(IntIdx), "ITEMDET")
                                Next IntIdx
                                dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsDescDet)
                            End If
                        End If
                    End If

                    ' Description_GrdXml goes through the same conversion but without the table
                    ' and row checks, so a non-empty cell has to parse to at least one table
                    ' before Tables(0) is read.
                    Dim DSCmbXml As Object = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                    If DSCmbXml <> "" Then
                        dsTypes = objTDll.FnXMLToDS(DSCmbXml)
                        DSCmbXml = objTDll.FnXMLInEltFrmt(dsTypes)
                        dsTypes = objTDll.FnXMLToDS(DSCmbXml)
                        dsTypes.Tables(0).TableName = "ITEMDET"

                        For IntIdx = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsTypes, dssupd.Tables(0).Columns(IntIdx).ToString, dssupd.Tables(0).Rows(0)(IntIdx), "ITEMDET")
                        Next IntIdx
                        dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsTypes)
                    End If

                    objdal.ScrXmlSchema = ScrXmlSchema
                    Dim Str As String = "N"
                    Dim Str1 As String = "Y"
                    ' From here on Empno holds the customer ID from the first table of dsRtn. It
                    ' is compared with the built ID below and used as the key of the address
                    ' records.
                    Empno = dsRtn.Tables(0).Rows(0)("CusId")
                    AutoId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")
                    ' The constitution lookup must return at least one row. Its ConstType maps to
                    ' one letter: "Individual" gives I, "Institution" gives N, and any other value
                    ' gives T.
                    DsEduDet = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")))
                    consttype = DsEduDet.Tables(0).Rows(0).Item("ConstType")
                    If consttype = "Individual" Then
                        Constype = "I"
                    ElseIf consttype = "Institution" Then
                        Constype = "N"
                    Else
                        Constype = "T"  ' Updated for Tie up customer.
                    End If

                    ' Pads the old branch ID to three characters: "7" becomes "007", "12" becomes
                    ' "012", an empty ID becomes "00", and IDs of three or more characters stay
                    ' unchanged.
                    If Len(StrBrId) <= 1 Then
                        StrBrId = "00" & StrBrId
                    ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                        StrBrId = "0" & StrBrId
                    End If

                    ' ShrType maps to one letter: ASREP or ASINST in any letter case give A,
                    ' exactly "BS" gives B, and anything else gives N.
                    Memtype = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")
                    If UCase(Memtype) = "ASREP" Or UCase(Memtype) = "ASINST" Then
                        Memtype = "A"
                    ElseIf Memtype = "BS" Then
                        Memtype = "B"
                    Else
                        Memtype = "N"
                    End If

                    ' The expected customer ID joins the member letter, the padded branch, the
                    ' constitution letter, StrCusSeq (always "0" in this method) and AutoNum. For
                    ' example, A, 007, I, 0 and 123 give "A007I0123". When this differs from the
                    ' stored CusId after trimming, NewCusID gets the new value and a P010 message
                    ' naming it is added.
                    CusVal = Memtype & StrBrId & Constype & StrCusSeq & AutoId
                    If Empno.Trim <> CusVal.Trim Then
                        dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = CusVal.Trim
                        StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                        ' The caption of CusID is passed twice, joined by "|", as the parameters
                        ' of the P010 resource text.
                        StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & CusVal, "")
                    End If

                    ' When ChargeID is not empty, every row of CUS_tAcctCharges gets the approval
                    ' date-time and the approving user.
                    SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                    If Not SelectedItems = "" Then
                        FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                        FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                    End If
                    ' FnChkChildApproval reports through strLclRet, which still holds the
                    ' FnAppTrans result. Any code other than "-1" leads to the rollback and early
                    ' return below, with element 1 used as the message text.
                    Call FnChkChildApproval(strUnqID, ds, strLclRet)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    ' The early return hands back strLclRet itself, so its element 0 is the
                    ' failing code and its element 1 is the rebuilt screen XML.
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        Return strLclRet
                    End If
                    If strLclRet(0) = "-1" Then
                        ' The queue entry for this menu and key is deleted only after the child
                        ' check passes; a failed deletion marks the transaction for rollback.
                        strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If

                    ' The address step runs only if the queue deletion returned "-1". Column 0 of
                    ' TBLCONTROL row 0 holds the address grid as XML, and when it is empty no
                    ' address is written.
                    If strLclRet(0) = "-1" Then
                        dsDataSet = dsnew.Copy
                        strval1 = dsDataSet.Tables("TBLCONTROL").Rows(0)(0)
                        If strval1 <> "" Then
                            dsAddRef = objTDll.FnXMLToDS(strval1)
                            strval1 = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strval1)
                            dsAdd = New DataSet
                            dsAdd.Tables.Add("ITEMDET")
                            dradd = dsAdd.Tables("ITEMDET").NewRow
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""
                            ' Each grid row is copied into the single ITEMDET row of dsAdd, whose
                            ' columns are created on the first pass. Every pass overwrites that
                            ' same row before it is serialized.
                            For intRow = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For intCol = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If intRow = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intCol).ColumnName)
                                    End If
                                    dsAdd.Tables("ITEMDET").Rows(0)(intCol) = dsAddRef.Tables(0).Rows(intRow)(intCol)
                                Next intCol

                                ' Approval columns from dssupd are added on the first pass only.
                                ' Later passes write only the grid's own column indexes, so those
                                ' approval values carry over to every address.
                                If intRow = 0 Then
                                    For IntCnt = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(IntCnt).ToString, dssupd.Tables(0).Rows(0)(IntCnt), "ITEMDET")
                                    Next IntCnt
                                End If

                                strval1 = objTDll.FnXMLInAttrFrmt(dsAdd)

                                ' FnAssignAddsToDS stamps each address with purpose "CUS", the
                                ' customer ID, sub ID "1" and the approval fields for tag A. It
                                ' returns the address as XML, which is appended to stradd.
                                strval2 = FnAssignAddsToDS("CUS", Empno, "1", strval1, strCrtdDtTime, strCrtdBy, strOPRTN)
                                stradd = stradd & strval2

                            Next intRow
                            ' Each fragment carries its own NewDataSet wrapper, so all wrappers
                            ' are removed and one is put around the whole string. For example,
                            ' <NewDataSet><ITEMDET a/></NewDataSet> and <NewDataSet><ITEMDET
                            ' b/></NewDataSet> become <NewDataSet><ITEMDET a/><ITEMDET
                            ' b/></NewDataSet>.
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"


                            ' All addresses are saved in one call with the flags "Y" and "A"; any
                            ' result other than "-1" marks the transaction for rollback.
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")

                            If StrAddRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If

                    End If

                    If StrCommitFld = "-1" Then
                        strMsgID = "P003" ' Approve
                    Else
                        strMsgID = "E001"
                    End If
                ElseIf strAppRet(0) = "2" Then
                    If strLclRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
                    End If
                    strMsgID = "P014"
                ElseIf strAppRet(0) = "3" Then
                    strMsgID = "P007"
                    StrCommitFld = "0"
                ElseIf strAppRet(0) = "4" Then

                    ' For Transfer Child
                    Call FnChkChildApproval(strUnqID, ds, strLclRet)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    ' Unlike code "1", this path does not return after its rollback. It continues
                    ' to the message and commit blocks below with StrCommitFld at "0".
                    If StrCommitFld = "0" Then
                        strerrmsg = strLclRet(1)
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                        StrCommitFld = "0"
                    End If

                    ' V040 is chosen only when the child check passed, after the queue entry has
                    ' been deleted.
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

                ' strMsgID is a field that this method never clears. Its value here is the one set
                ' above or, if no branch set one, the value left by an earlier call.
                If strMsgID = "" Then
                    strerrmsg = strerrmsg

                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "") 'Message Descrition is assigned to message tag
                End If

                ' The approval branch commits only if no step set StrCommitFld to "0", and
                ' StrRet(0) reports the same outcome.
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

                ' R opens its own transaction and passes this menu, the key and branch "1" to
                ' FnReject.
                tranmode2 = objtxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                strtxnflag = "Y"

                StrRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                ' A "-1" from FnReject leads to P004 and a commit. Any other result rolls back
                ' with E001 and returns the reject code in StrRet(0).
                If StrRejRet(0) = "-1" Then
                    Dim strval As String = "R"
                    Dim strval3 As String = "N"

                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "") 'Message Descrition is assigned to message tag
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If
                Else
                    StrCommitFld = "0"
                    StrRet(0) = StrRejRet(0)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "") 'Message Descrition is assigned to message tag
                End If

                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    strtxnflag = "N"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    strtxnflag = "N"
                End If

            End If

            ' NF, GF, A, R and any unknown tag reach this shared reply, which is built from dsRtn
            ' and every message added along the way.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' strtxnflag is still "Y" only when an exception left a branch between
            ' BeginTransaction and its commit or rollback. The open transaction is then rolled
            ' back before the connection closes.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function


    ''' <summary>
    ''' Reports the result of the child approval check through the ByRef strLclRet and sets no
    ''' return value. It first reads the business date and the branch, product and account from ds,
    ''' whose CUS_tCusMst and CUS_tShrAcctMst tables need a row 0.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        Dim dsMsg As DataSet
        Dim IntCnt As Integer
        Dim InInt As Integer
        Dim Empbr As String
        Dim utdate As String
        Dim daappmsg As DataSet
        Dim acctid As String
        Dim strmsgparam1 As String
        Dim StrLclRet1(2) As String
        Dim strmsg As String

        Try
            utdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' This overwrites the StrBrId field with the customer's branch. In FnSetToDB's
            ' approval path this happens after the customer ID has already been built from the
            ' padded old branch.
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            acctid = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")

            ' A "0" arriving in strLclRet is kept, and its element 1 becomes the current message
            ' text, so the caller sees the earlier failure.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)

            End If

            dsMsg = New DataSet
            ' When StrLclRet1 holds "0", its element 1 is read as a table of ERRORNO and VALUE
            ' rows. Each row adds one ERROR message, using the resource text for ERRORNO filled
            ' from VALUE, and strLclRet gets "0" and the combined messages.
            If StrLclRet1(0) = "0" Then
                dsMsg = objTDll.FnXMLToDS(StrLclRet1(1))
                InInt = dsMsg.Tables(0).Rows.Count - 1

                For IntCnt = 0 To InInt
                    strLclRet(0) = StrLclRet1(0)

                    strerrmsg1 = objTDll.FNReadResource(dsMsg.Tables(0).Rows(IntCnt).Item("ERRORNO"), strlang, "MSG")
                    strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(dsMsg.Tables(0).Rows(IntCnt).Item("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsMsg.Tables(0).Rows(IntCnt).Item("ERRORNO"), "ERROR", strmsgparam1, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads data into the screen dataset for the operation tag. U loads a queued record by primary
    ''' key, M and V fetch the transaction or its view by employee number, and N fetches the
    ''' employee's details. Found records return "-1" with the XML of ds, and a DAL code "0" returns
    ''' "1" with message V017. Paths that reach the end return StrRet with the XML of dsRtn, and the
    ''' Finally block closes the connection in every case.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim dsUnAuth As DataSet
        Dim strErrMapKey As String
        Dim dsErrMsg As DataSet
        Dim strKeyVal As String
        Dim StrRetun As String
        Dim strMsgID As String
        Dim InInt As Integer
        Dim IntCnt As Integer
        Dim strMsgParam1 As String
        Dim strValue As String
        Dim ShowApr As String
        Dim showRej As String
        Dim nm As String
        Try
            Dim Strst As String
            Dim strmessage As String
            Dim bFldApprFlag As Boolean
            Dim strrem As String
            Dim oStrRetArr(0) As String
            dsUnAuth = New DataSet
            FnAssgnEvToStr(strXml, ColnEntVar, ds)  'AssignEventValue
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, Me.dsRtn, strerrmsg, Me.ScrXmlSchema)
            ' TBLCONTROL and TBLCONTROLDEF of dsRtn must have a row 0. In this method the queue
            ' key is the old branch ID alone.
            StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("OldBrID")
            strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("OldBrID")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "U" Then
                ' The key is read from ds and converted to Integer, so a missing or non-numeric
                ' HDU_PK_ID throws before the fetch.
                Dim PkId As Integer = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                oStrRetArr = objUnAuth.FnGETUnAuth(strUnqID, PkId)

                ' On "-1", the queued screen XML in row 0, column 0 replaces ds, and the caller's
                ' key is written back into TBLCONTROLDEF of the loaded copy. Any other result
                ' falls through; U matches none of the later branches, so it ends at the shared
                ' reply.
                If oStrRetArr(0) = "-1" Then
                    dsUnAuth = objTDll.FnXMLToDS(oStrRetArr(1))
                    ds = New DataSet
                    ds = objTDll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0)(0))

                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = PkId

                    With ds.Tables("TBLCONTROLDEF").Rows(0)
                        .Item("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    End With
                    If oStrRetArr(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet

                    End If
                End If
            End If
            If strOPRTN = "M" Or strOPRTN = "V" Then

                ' An empty employee number returns a fixed P020 message without any fetch;
                ' StrRet(0) is not set on this path.
                If strCusId.Length <= 0 Then
                    Dim xmlstring As String
                    xmlstring = "<ERRMSG><Process><ID>P020</ID><CTRLID /><MSGVALUE>Invalid Employee No</MSGVALUE></Process></ERRMSG>"
                    objtxn.FuncCommitTransaction(strUnqID)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, xmlstring)
                    Return StrRet
                End If

                objBL.ScrXmlSchema = ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption
                If strOPRTN = "M" Then
                    strLclRet = objdal.FnFetchtrans(strUnqID, strCusId) 'To fetch the transaction table value
                End If
                If strOPRTN = "V" Then
                    strLclRet = objdal.FnFetchView(strUnqID, strCusId) 'To fetch the transaction table value
                End If
                ' The first returned table supplies the old branch, designation, basic, scale and
                ' HRA for TBLCONTROL. The second table becomes an ITEMDET grid stored in attribute
                ' format in Grdtransfer_GrdXml. TBLCONTROL of ds must already have all these
                ' columns, because values are set by name and no columns are added.
                If strLclRet(0) = "-1" Then
                    Dim dsRetBy As New DataSet
                    Dim dsRtnDes As New DataSet
                    Dim dsbrdet As New DataSet

                    dsbrdet = objTDll.FnXMLToDS(strLclRet(1))
                    ds.Tables("TBLConTROL").Rows(0)("DOldBrID") = dsbrdet.Tables(0).Rows(0).Item("OldBrName")
                    ds.Tables("TBLConTROL").Rows(0)("OldBrID") = dsbrdet.Tables(0).Rows(0).Item("OldBrID")
                    ds.Tables("TBLConTROL").Rows(0)("Desig") = dsbrdet.Tables(0).Rows(0).Item("Desig")
                    ds.Tables("TBLConTROL").Rows(0)("OldBasic") = dsbrdet.Tables(0).Rows(0).Item("OldBasic")
                    ds.Tables("TBLConTROL").Rows(0)("OldScal") = dsbrdet.Tables(0).Rows(0).Item("OldScal")
                    ds.Tables("TBLConTROL").Rows(0)("OldHra") = dsbrdet.Tables(0).Rows(0).Item("OldHra")

                    ' A one-row table holding only Grdtransfer_GrdXml, with the same grid XML, is
                    ' also appended to ds before the reply is built.
                    Dim dtControltables As New DataTable("TBLCONTROL")
                    Dim dtdetail As New DataTable
                    Dim dsapprove As New DataSet
                    Dim dtadd As DataRow

                    dtControltables = New DataTable
                    dtControltables.Columns.Add("Grdtransfer_GrdXml", System.Type.GetType("System.String"))

                    dtadd = dtControltables.NewRow
                    dtControltables.Rows.Add(dtadd)

                    dtdetail = New DataTable
                    dsapprove = New DataSet

                    dtdetail = dsbrdet.Tables(1).Copy
                    dsapprove.Tables.Add(dtdetail)
                    dsapprove.Tables(0).TableName = "ITEMDET"
                    dsapprove.DataSetName = "NewDataSet"

                    dtControltables.Rows(0)("Grdtransfer_GrdXml") = objTDll.FnXMLInAttrFrmt(dsapprove)

                    ds.Tables("TBLCONTROL").Rows(0)("Grdtransfer_GrdXml") = objTDll.FnXMLInAttrFrmt(dsapprove)

                    ds.Tables.Add(dtControltables)
                End If
                ' Only "0" maps to "1" with V017. Every other code, including "-1", returns "-1",
                ' so M and V always return here.
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If

            ElseIf strOPRTN = "N" Then
                objBL.ScrXmlSchema = ScrXmlSchema
                objBL.ScrXmlCaption = ScrXmlCaption


                ' N reads the employee record by employee number. Its branch, designation, basic,
                ' scale and HRA go into TBLCONTROL, and NewScal starts equal to the current
                ' ScaleID. A "-1" returns "-1", and "0" returns "1" with V017.
                strLclRet = objdal.FnEmpDetl(strUnqID, strCusId) 'To fetch the transaction table value
                If strLclRet(0) = "-1" Then

                    Dim dsRetBy As New DataSet
                    Dim dsRtnDes As New DataSet
                    Dim dsEmpDet As New DataSet

                    dsEmpDet = objTDll.FnXMLToDS(strLclRet(1))
                    ds.Tables("TBLConTROL").Rows(0)("OldBrID") = dsEmpDet.Tables(0).Rows(0).Item("BranchID")
                    ds.Tables("TBLConTROL").Rows(0)("Desig") = dsEmpDet.Tables(0).Rows(0).Item("Description")
                    ds.Tables("TBLConTROL").Rows(0)("OldBasic") = dsEmpDet.Tables(0).Rows(0).Item("Basic")
                    ds.Tables("TBLConTROL").Rows(0)("OldScal") = dsEmpDet.Tables(0).Rows(0).Item("ScaleID")
                    ds.Tables("TBLConTROL").Rows(0)("NewScal") = dsEmpDet.Tables(0).Rows(0).Item("ScaleID")
                    ds.Tables("TBLConTROL").Rows(0)("OldHra") = dsEmpDet.Tables(0).Rows(0).Item("OldHra")

                    If strLclRet(0) = "0" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    Else
                        strLclRet(0) = "-1"

                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Return strLclRet
                    End If
                ElseIf strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If

                ' Reached only when FnEmpDetl returns a code other than "-1" or "0". The branch
                ' description lookup result stays in RetDesc, and StrRet(0) becomes "-1".
                RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)

                StrRet(0) = "-1"

            ElseIf strOPRTN = "G" Then

            ElseIf strOPRTN = "U" Then
            ElseIf strOPRTN = "H" Then
            End If
            ' The event collection gets evTaskName "ChkLstBoxLoad" before serializing, so the
            ' reply from this shared tail carries that task name.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return (StrRet)

        Catch
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a customer master record inside one ReadCommitted transaction. When FnCusMstAppChk
    ''' returns "-1", it first checks for child records and stops with validation messages if any
    ''' exist. Otherwise, and whenever the check returns something else, it deletes the queue
    ''' entries for this menu and key and then the master record. Element 0 of the reply comes only
    ''' from StrCommitFld ("-1" committed, "0" rolled back), and element 1 is the XML from the last
    ''' step.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Dim tranmode1 As Boolean
        Dim oStrRetArr(2) As String
        Dim oStrRetArr1(2) As String
        Dim strErrMapKey As String
        Dim dsErrMsg As DataSet
        Dim intRow As Integer
        Dim strMsgID As String
        Dim InInt As Integer
        Dim IntCnt As Integer
        Dim strMsgParam1 As String
        Dim strValue As String
        Dim tstrBrId As String
        Dim tstrCusId As String
        Dim ShowApr As String
        Dim showRej As String
        Dim tstrchkid As String
        Dim dsdet As New DataSet
        Dim inti As Integer
        Dim strCheckID As String
        Dim trandel As Boolean

        Try

            oStrRetArr(0) = "-1"
            oStrRetArr1(0) = "-1"
            dsdet = New DataSet
            tstrchkid = "-1"
            StrCommitFld = "-1"

            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strCusId = ds.Tables(0).Rows(0).Item("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") 'Primary Key ID fields
            ' The queue key is branch and customer ID; for example, "007" and "A007I0123" give
            ' "007|A007I0123". The key and the menu ID are written into TBLCONTROL, which must
            ' have ScrMVal and MnuID columns, so they travel in the XML passed to FnDelCusMst.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
            strTblName = ds.Tables(0).TableName

            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal

            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId

            ' The customer's last name is kept in StrDispFld, a field that FnSetToDB's NF draft
            ' insert also reads.
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")


            ' ds is parsed again after the key fields were set, and the XML sent to FnDelCusMst is
            ' taken from ds afterwards.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, Me.ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)

            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            ' trandel marks an open transaction and turns False after the commit or rollback
            ' below, so the Finally block rolls back only when an exception interrupted the work.
            tranmode1 = objtxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
            trandel = True

            tstrchkid = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            If tstrchkid = "-1" Then

                oStrRetArr = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                If oStrRetArr(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If Not oStrRetArr(0) = "-1" Then
                    dsdet = objTDll.FnXMLToDS(oStrRetArr(1))
                    ' Each child-record row (ERRORNO, VALUE) adds one VALIDATION message with its
                    ' resource text. Element 1 is rebuilt on each pass, so after the loop it holds
                    ' all the messages.
                    For IntVald = 0 To dsdet.Tables(0).Rows.Count - 1
                        strErrMapKey = objTDll.FNReadResource(dsdet.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                        strValue = dsdet.Tables(0).Rows(IntVald).Item("VALUE")
                        strMsgParam1 = clsXMLMessage.FnAssgnMsgParam(strValue, strErrMapKey)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsdet.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strMsgParam1, "")
                        oStrRetArr(0) = "0"
                        oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' Queue entries are deleted first, and FnDelCusMst runs only if they were
                    ' removed.
                    oStrRetArr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If oStrRetArr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If oStrRetArr(0) = "-1" Then
                        oStrRetArr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If oStrRetArr(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If oStrRetArr(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            oStrRetArr(0) = "-1"
                            oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' A failed FnDelCusMst supplies its own message text in element 1, and
                            ' that text replaces strerrmsg.
                            strerrmsg = oStrRetArr(1)
                            oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        oStrRetArr(0) = "1"
                        oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                ' When the approval check returns anything other than "-1", no child check is made
                ' and the same queue and master deletion runs.
                oStrRetArr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If oStrRetArr(0) <> "-1" Then
                    StrCommitFld = "0"
                End If

                If oStrRetArr(0) = "-1" Then
                    oStrRetArr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If oStrRetArr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If oStrRetArr(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        oStrRetArr(0) = "-1"
                        oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = oStrRetArr(1)
                        oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    oStrRetArr(0) = "1"
                    oStrRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If

            End If


            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                trandel = False
                oStrRetArr1(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                trandel = False
                oStrRetArr1(0) = "0"
            End If
            ' Codes such as "0" or "1" set in oStrRetArr(0) along the way are not returned; the
            ' caller sees only the commit outcome and the message XML.
            oStrRetArr1(1) = oStrRetArr(1)
            Return oStrRetArr1

        Catch
            Throw
        Finally
            If trandel = True Then
                objtxn.FuncRollbackTransaction(strUnqID)


            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try


    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim colRetVars, colWhereVars As Collection
        Dim strListDispxml As String
        Dim dsrtnvalues As New DataSet

        Try
            colRetVars = New Collection
            colWhereVars = New Collection

            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' If CUS_tShrAcctMst has no PrdID column, strPrdId keeps the value an earlier call
                ' on this instance left in the field.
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

                ' The parameter name goes into colWhereVars and its value into colRetVars, both at
                ' position 1, so the two collections stay paired by index.
                colWhereVars.Add("@P_PrdID")
                colRetVars.Add(strPrdId)
            End If
            ' FuncInitComp runs before every list fetch, and the connection opened above is closed
            ' in the Finally block.
            ObjWELNONO.FuncInitComp()

            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colRetVars, colWhereVars)
            strListDispxml = objTDll.FnDSToXML(DsObj)
            Return strListDispxml

        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Handles a control event on the screen. TXTConstCode with a code validates that code and sets
    ''' the control layout, CBOCustomerType resets the layout for a member or non-member, and
    ''' TXTPrdID with a product validates it and loads its share type and charges. Failures add V002
    ''' with the field caption. The reply is strLclRet, whose element 0 is "-1" or "0" and whose
    ''' element 1 is the XML of dsRtn with all messages.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        Dim fills As String
        Dim fillsStr As String
        Dim Constr As String
        Dim ConstVal As String
        Dim Ret As String()
        Dim errormsg As String
        Dim strmessage As String
        Dim strMsgParam1 As String
        Dim id As String
        Dim statusid As String
        Dim effdate As String
        Dim msgStr As String
        Dim CheckStatus As String
        Dim Selectstatus As String
        Dim dsempdet As DataSet
        Dim dsDepEmpno As DataSet
        Dim dsshrdet As DataSet
        Dim strShrType As String
        Try


            Dim ListNames(2) As String

            Dim dsDepEmp As New DataSet

            ' strLclRet is the shared field array. Element 0 starts at "-1", so a control that
            ' matches no branch still returns success.
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, ScrXmlSchema)

            ' CUS_tCusMst and CUS_tShrAcctMst, with these columns, must have a row 0, because they
            ' are read for every event before the control name is checked.
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")

            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")

            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")

            Dim strVal As Object = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            'Constitution code
            If strVal <> "" And ctrlname = "TXTConstCode" Then
                ' The lookup returns XML, and an empty string means there is no such code, which
                ' sets element 0 to "0".
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strVal)
                If strLclRet(1) = "" Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    dsDepEmp = objTDll.FnXMLToDS(strLclRet(1))

                    ' Only two letters are used here: "Individual" gives I, and any other type
                    ' gives O.
                    If dsDepEmp.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        ConstVal = "I"
                    Else
                        ConstVal = "O"
                    End If
                    ' The type text is kept in ConstypeHdn so that the TXTPrdID handler can choose
                    ' the letter without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsDepEmp.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run before Fntask, because it drops and recreates
                    ' TBLOMTASK, which would discard rows that Fntask had added. For a customer
                    ' type that is neither value, Fntask appends to the TBLOMTASK already in
                    ' dsRtn.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If
                    Call Fntask(dsRtn, , ConstVal)

                Else
                    Dim StrFldNames() As String
                    Dim RowCnt As Integer
                    Dim FldName As String

                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)

                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    msgStr = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)

                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", msgStr, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"

                End If

            End If
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    Call FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    Call FntaskMember(dsRtn, "NonMem")
                End If

                ' A customer-type change always lays out the individual fields, whatever the
                ' constitution.
                Call Fntask(dsRtn, , "I")

            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                If strLclRet(0) = "-1" Then
                    dsshrdet = New DataSet
                    ' The product's share details set WhetherRepatriate and ShrType; ShrType is
                    ' the column that FnSetToDB's approval path reads to choose the member letter.
                    dsshrdet = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")))

                    If dsshrdet.Tables.Count > 0 Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsshrdet.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsshrdet.Tables(0).Rows(0).Item("PrdShrtDesc")

                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            ConstVal = "I"
                        Else
                            ConstVal = "O"
                        End If

                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If
                        Call Fntask(dsRtn, , ConstVal)
                    End If
                    ' The product's charge IDs are fetched next. The check compares element 0 with
                    ' -1 as a number, so the string "-1" matches.
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)

                    If strChargeID(0) = -1 Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1))
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""

                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1

                            ' Charge IDs are joined with "|" and no separator after the last one.
                            ' For example, rows C1, C2, C3 put "C1|C2|C3" in place of the current
                            ' ChargeId value.
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next inti
                    End If

                    ' Element 0 is "-1" after a valid product, whatever the charge fetch returned.
                    strLclRet(0) = "-1"
                Else

                    Dim StrFldNames() As String
                    Dim RowCnt As Integer
                    Dim FldName As String

                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    msgStr = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)


                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", msgStr, "")

                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If


            ' Element 1 is always replaced here by the rebuilt screen XML, so the message text
            ' stored in it above reaches the caller through strerrmsg inside that XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet
        Catch
            Throw

        Finally

            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds TBLOMTASK, the table of control instructions sent to the screen, and fills it for a
    ''' member or non-member layout. The table is removed and added again with one blank row and
    ''' seven string columns. Each FnTaskGroup call then appends a row, so the blank row stays first
    ''' and empty. The DataSet is changed in place, and no value is returned.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet

        Dim strcheck As String
        Dim strvalue As Boolean
        Dim dtRow As DataRow
        Dim dtCol As DataColumnCollection
        Dim strTask As String
        Dim dsClear As DataSet
        Dim tblClear As DataTable
        Dim rowClear As DataRow
        Dim ChkListFlds As String
        Dim Indx As Integer

        Try

            strvalue = False

            ' Remove throws ArgumentException when ds has no TBLOMTASK table, so the screen XML
            ' must already include one.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            dtRow = ds.Tables("TBLOMTASK").NewRow
            ds.Tables("TBLOMTASK").Rows.Add(dtRow)

            ' The column order matches FnTaskGroup's flag arguments: ENABLE, VISIBLE, READONLY,
            ' ROWHIDE, CLEARCTL, then FOCUSTOCTRL.
            dtCol = ds.Tables("TBLOMTASK").Columns
            With dtCol
                .Add("CTLID", System.Type.GetType("System.String"))
                .Add("ENABLE", System.Type.GetType("System.String"))
                .Add("VISIBLE", System.Type.GetType("System.String"))
                .Add("READONLY", System.Type.GetType("System.String"))
                .Add("ROWHIDE", System.Type.GetType("System.String"))
                .Add("CLEARCTL", System.Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            End With

            strTask = ""

            ' "Mem" shows the member fields and "NonMem" hides them; any other type leaves only
            ' the blank row.
            If strCusType = "Mem" Then

                strTask = "ShowMemDet"

            ElseIf strCusType = "NonMem" Then

                strTask = "HideMemDet"

            Else
                strTask = ""
            End If

            ' Modes U and H are both treated as read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            ' Each call sets enable, visible, read-only, row-hide and clear, in that order. For
            ' example, ("TXTAltID","n","y","n","n","n") keeps the field visible but disabled, and
            ' ("TXTAltID","y","n","n","y","n") hides its row.
            If strTask = "ShowMemDet" Then
                If strmode = "ReadOnly" Then

                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", "", True)
                    ' The repatriation fields are shown only when WhetherRepatriate is exactly
                    ' "Yes"; otherwise their rows are hidden.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", "", True)

                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", "", True)
                    End If


                Else
                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", "", True)
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", "", True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", "", True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", "", True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", "", True)
                    End If

                End If

            ElseIf strTask = "HideMemDet" Then
                ' Non-members get every member field hidden, including the charge list and the
                ' currency.
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", "", True)
                Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", "", True)
                Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", "", True)
                Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", "", True)
            End If
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Appends control instructions for the personal-detail fields to TBLOMTASK without clearing
    ''' it, so rows from an earlier FntaskMember call stay. The layout depends on strCons, where "I"
    ''' shows the fields, and on strmode, where U and H make them read-only. The DataSet is changed
    ''' in place, and no value is returned.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet


        Dim strcheck As String
        Dim strvalue As Boolean
        Dim dtRow As DataRow
        Dim dsClear As DataSet
        Dim tblClear As DataTable
        Dim rowClear As DataRow
        Dim ChkListFlds As String
        Dim Indx As Integer

        Try

            strvalue = False


            If strmode = "U" Then
                strmode = "ReadOnly"
            End If

            If strmode = "H" Then
                strmode = "ReadOnly"
            End If

            ' "AM" adds editable rows for TXTConstCode and TXTPrdID. Since "AM" is not read-only,
            ' the editable layout follows.
            If strmode = "AM" Then
                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", "", True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", "", True)
            End If

            If strmode <> "ReadOnly" Then
                If strCons = "I" Then

                    Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", "", True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", "", True)


                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", "", True)

                Else
                    ' For constitutions other than individual, the same fields are hidden and
                    ' disabled.
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", "", True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", "", True)

                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", "", True)


                End If
            Else
                ' In read-only mode the individual fields stay visible but read-only, and other
                ' constitutions keep them hidden.
                If strCons = "I" Then
                    Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", "", True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", "", True)

                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", "", True)

                Else
                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", "", True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", "", True)

                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", "", True)

                End If

            End If

        Catch ex As Exception
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Read by every parse of screen XML in this class and passed on to objdal and objBL.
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
    ''' Read by FnReadCaption to find field captions for messages P010 and V002, and passed on to
    ''' objBL.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property

    ' Next sequence number generation
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        ' Returns the next value of sequence Purpose. An empty current value means the sequence is
        ' new: it is initialized with the arguments 1, 1, "", "", 1, and the next value is taken
        ' with the prefix and suffix. For an existing sequence, strlocation is passed as the third
        ' argument instead.
        Try
            Dim CurrVal As String
            Dim nxtval As String
            With objseq
                CurrVal = .GetCurrentValue(strUnqID, Purpose)

                If CurrVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1)
                    nxtval = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx)
                    Return objTDll.FnXMLToDS(nxtval).Tables(0).Rows(0)("Value")
                Else
                    nxtval = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return objTDll.FnXMLToDS(nxtval).Tables(0).Rows(0)("Value")
                End If
            End With
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one control instruction into TBLOMTASK. With IsNewDataRow True a new row is appended.
    ''' With False the last row is overwritten, which throws on an empty table because the index is
    ''' -1. An omitted flag is written as an empty string.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = vbNullString, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim indx As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dtnewrow As DataRow
            If IsNewDataRow = True Then
                ' indx now equals Rows.Count, so the test below always holds and a row is always
                ' appended.
                indx = indx + 1

                If indx >= dsTask.Tables("TBLOMTASK").Rows.Count Then
                    dtnewrow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(dtnewrow)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(indx).Item("CTLID") = CtlID
            ' An omitted Char argument is Nothing, so the column is set to "". A string argument
            ' such as "y" arrives as its first character.
            If Not yRnEnable = Nothing Then dsTask.Tables("TBLOMTASK").Rows(indx).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(indx).Item("ENABLE") = ""
            If Not yRnVisible = Nothing Then dsTask.Tables("TBLOMTASK").Rows(indx).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(indx).Item("VISIBLE") = ""
            If Not yRnReadOnly = Nothing Then dsTask.Tables("TBLOMTASK").Rows(indx).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(indx).Item("READONLY") = ""
            If Not yRnRowHide = Nothing Then dsTask.Tables("TBLOMTASK").Rows(indx).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(indx).Item("ROWHIDE") = ""
            If Not yRnClearCtl = Nothing Then dsTask.Tables("TBLOMTASK").Rows(indx).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(indx).Item("CLEARCTL") = ""
            If Not FocusToCtlID = vbNullString Then dsTask.Tables("TBLOMTASK").Rows(indx).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(indx).Item("FOCUSTOCTRL") = ""


        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Takes the next value of strPurpose for branch strBrID and passes it back through
    ''' SetNextValue. It returns the value SetNextValue reports when its Changed column is not "0",
    ''' and otherwise the value first read. When the first call returns no table or no row, nothing
    ''' is assigned and the result is Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dtAutoNum As DataSet
        Dim dsNext As DataSet

        Try
            dtAutoNum = New DataSet
            dsNext = New DataSet
            With objseq

                dtAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dtAutoNum.Tables.Count > 0 Then
                    If dtAutoNum.Tables(0).Rows.Count > 0 Then
                        Dim dval As String
                        Dim strXml As String
                        Dim newseq As String

                        Dim strrowemp As String
                        dval = dtAutoNum.Tables(0).Rows(0).Item("Value")
                        strXml = .SetNextValue(strUnqID, dval, strPurpose, "", strBrID)
                        dsNext = objTDll.FnXMLToDS(strXml)
                        If dsNext.Tables(0).Rows(0).Item("Changed") <> "0" Then

                            dval = dsNext.Tables(0).Rows(0).Item("Value")
                        End If
                        FnSetAutoNum = dval

                    End If
                End If
                Exit Function
            End With

        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the next sequence value without calling SetNextValue; when there is no row, the
    ''' result is Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Dim dtAutoNum As DataSet
        Dim dsNext As DataSet
        Dim StrNewNo As String

        Try
            dtAutoNum = New DataSet
            dsNext = New DataSet
            With objseq

                dtAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                If dtAutoNum.Tables(0).Rows.Count > 0 Then
                    StrNewNo = dtAutoNum.Tables(0).Rows(0).Item("Value")
                    Return StrNewNo
                End If
            End With

        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Parses one address XML and stamps it for the operation. NC, GC and A get approval fields
    ''' plus PURPOSE, ID and SUBID, MC gets modification fields, and every operation gets created-by
    ''' and created-date. Fields are written through FnAssignToDS, which fills every row for a new
    ''' column but only row 0 for an existing one. The result is the dataset in attribute format.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String _
                                         , ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Dim dsRtnVal As DataSet

        Try
            dsRtnVal = New DataSet
            Dim strapproversion As String
            Dim StrApprChk(2) As String
            Dim StrRemXml As String
            Dim StrMemType As String
            Dim dssrow As DataSet
            Dim dt As New DataTable

            StrApprChk = New String(2) {}
            Dim appr As String
            dsRtnVal = objTDll.FnXMLToDS(strAddsXml)

            If Oprtn = "NC" Or Oprtn = "GC" Then
                StrApprChk = objuna.FnChkApprv(strUnqID, StrMnuId)

                ' A "0" from FnChkApprv marks the address as approved automatically, with "Auto"
                ' as the approver.
                If StrApprChk(0) = "0" Then
                    FnAssignToDS(dsRtnVal, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsRtnVal, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "SENDTOEDIT", "N", "ITEMDET")
                Else

                    ' Otherwise the address waits for approval with SENDTOEDIT set to "Y". The
                    ' empty values only make sure the columns exist and do not change existing
                    ' ones.
                    FnAssignToDS(dsRtnVal, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "REJECT", "", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "SENDTOEDIT", "Y", "ITEMDET")
                End If
                FnAssignToDS(dsRtnVal, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsRtnVal, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsRtnVal, "SUBID", SubID, "ITEMDET")

            ElseIf Oprtn = "MC" Then
                FnAssignToDS(dsRtnVal, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsRtnVal, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                ' For approval the address is always marked approved; only the "Auto" approver and
                ' the approval date depend on FnChkApprv.
                StrApprChk = objuna.FnChkApprv(strUnqID, StrMnuId)

                If StrApprChk(0) = "0" Then
                    FnAssignToDS(dsRtnVal, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsRtnVal, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    FnAssignToDS(dsRtnVal, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsRtnVal, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsRtnVal, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsRtnVal, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsRtnVal, "SUBID", SubID, "ITEMDET")

            End If

            ' CRTDBY and CRTDDT are written for every operation, including tags that match no
            ' branch.
            FnAssignToDS(dsRtnVal, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsRtnVal, "CRTDDT", AccessdDt, "ITEMDET")

            strapproversion = objTDll.FnXMLInAttrFrmt(dsRtnVal)
            Return strapproversion

        Catch
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Sets ItmName in table TblNumber, which is looked up by name. A new column gets ItmVal in
    ''' every row; for example, three rows all become "X". An empty ItmVal leaves the new column
    ''' null.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Dim intRowIdx As Integer

        Try
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))

                For intRowIdx = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(intRowIdx)(ItmName) = ItmVal.ToString
                Next
            Else
                ' When the column already exists, only row 0 is written, not every row. An empty
                ' ItmVal is never written, so passing "" only makes sure the column exists.
                If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(0)(ItmName) = ItmVal.ToString
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName to the first table and sets it in row 0, so row 0 must exist. Columns.Add
    ''' throws DuplicateNameException when the column already exists.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sets strItmName in every row of table StrTblNum, adding it as a string column when no column
    ''' has exactly that name. Unlike FnAssignToDS, it also writes existing columns in all rows, and
    ''' an empty value writes nothing. For example, a three-row table and the value "X" give "X" in
    ''' all three rows.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim BlnChk As Boolean = False
        Try
            Dim intIdx As Integer

            For intIdx = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intIdx).ColumnName = strItmName Then
                    BlnChk = True
                    Exit For
                End If
            Next
            If BlnChk = False Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If

            For intIdx = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then DSet.Tables(StrTblNum).Rows(intIdx)(strItmName) = strItmVal.ToString
            Next
        Catch
            Throw

        Finally

        End Try
    End Function

End Class

End Namespace
