Imports WELNONOFRW

Imports TTDataAccess.FRW.TTDataAccess
Imports TTDataAccess.FRW.TTDataAccess.DAComCon

Imports WELNONO.DAL_CustInfo
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN

Namespace OM_CustInfo
Public Class OM_EmpLFC

#Region "Private Varibales"

    ''' <summary>
    ''' Configuration object; FnAssgnEvToStr reads the connection string from it through GetCnStr on
    ''' every request.
    ''' </summary>
    Private objBbkConfig As New FRW.CBS_Config.CBS_Config
    'BL DALL Variable
    Private objBL As New BL_CustInfo.clsBL_CustomerMaster
    ''' <summary>
    ''' Draft store; only the "G" branch of FnFetchFrmDB reads from it, through FnGetDraft keyed by
    ''' the screen's primary key id.
    ''' </summary>
    Private objdraft As New FRW.TTDraft.DAL_Draft
    ''' <summary>
    ''' Data access object for the benefit master and the customer checks. Its calls return a
    ''' status/payload pair, and the code treats "-1" in slot 0 as the success path.
    ''' </summary>
    Private objdal As New DAL_CustInfo.clsDAL_EmpLFC
    Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Private objTDll As New FRW.TTDeveloper.StrManip
    Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN

    ''' <summary>
    ''' Turns the request XML into ColnEntVar plus a DataSet (FuncGetXMLString), turns them back
    ''' into reply XML (FuncSetXMLString), and builds the message string through FuncAppendMessage.
    ''' </summary>
    Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage
    ''' <summary>
    ''' Connection and transaction manager keyed by strUnqID. Every FuncCreateConnection in this
    ''' class has a matching FuncCloseConnection in a Finally block, so the connection is released
    ''' even when an exception is rethrown.
    ''' </summary>
    Private objtxn As New DAComCon
    ''' <summary>
    ''' Sequence generator used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Its results come back
    ''' as XML with a "Value" column.
    ''' </summary>
    Private objseq As New FRW.TTSeqCreator.DAComCon_SeqCreator
    ''' <summary>
    ''' Store for records awaiting authorisation: the "U" fetch, deletion of pending rows before a
    ''' master delete, and the approval check in FnAssignAddsToDS.
    ''' </summary>
    Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized
    ''' <summary>
    ''' Address data access object; used in the "H" fetch to load the customer's address rows.
    ''' </summary>
    Private objadd As New DAL_Address

    ''' <summary>
    ''' Event variables of the current request. FuncGetXMLString fills it, FnRtnEntColValue reads
    ''' from it, and FnChngEntColValues writes to it. Because it is handed back to FuncSetXMLString,
    ''' any value changed here (evTaskName, evModifiedBy and so on) reaches the reply.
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
    ''' Commit flag for FnDeleteFrmDB: it starts at "-1", any step whose result is not "-1" sets it
    ''' to "0", and "0" makes the delete roll back instead of commit.
    ''' </summary>
    Private StrCommitFld As String
    Private stradd As String
    Private strCrtdDtTime As String
    Private strerrmsg As String
    Private strlang As String
    Private strTblName As String
    Private strOPRTN As String
    ''' <summary>
    ''' Key for every objtxn call and most DAL calls, built in FnAssgnEvToStr from user id, menu id
    ''' and request date-time with spaces removed.
    ''' </summary>
    Private strUnqID As String
    ''' <summary>
    ''' Screen key value. FnSetToDB and FnDeleteFrmDB build it as "branch|id", while FnFetchFrmDB
    ''' stores the branch alone.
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
    ''' Read only in the Finally block of FnSetToDB, where "Y" triggers a rollback before the
    ''' connection closes.
    ''' </summary>
    Private strtxnflag As String
    Private strScrID As String
    Private tranmode1 As Boolean
    Private tranmode2 As Boolean
    ''' <summary>
    ''' Working DataSet for the reply in most methods; it is refilled from the request XML and may
    ''' be replaced outright (draft, unauthorised or history data) before being serialised back.
    ''' </summary>
    Private dsRtn As New DataSet
    Private dsBy As New DataSet
    ''' <summary>
    ''' Target of the first parse in FnAssgnEvToStr for fetch, save, delete and UI events. The M and
    ''' V fetch branches write the loaded benefit into this DataSet and return it instead of dsRtn.
    ''' </summary>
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
    ''' FnSetToDB and FnFetchFrmDB return this field array itself, so a slot that the current call
    ''' does not set keeps whatever an earlier call on the same instance left there.
    ''' </summary>
    Private StrRet(2) As String
    Private StrUnRet(2) As String
    Private StrAddRet(2) As String
    Private StrRetLcl(2) As String
    Private strChargeID(2) As String
    Private Ret(2) As String
    Private RetDesc(2) As String
    ''' <summary>
    ''' Status/payload pair shared by several methods; FnCallFrmUIEvent and the M and V fetch
    ''' branches return this field array directly.
    ''' </summary>
    Private strLclRet(2) As String
    Private strAppRet(2) As String
    Private StrSelChkLstItems() As String
    ''' <summary>
    ''' Loop index for building the pipe-separated charge id list in FnCallFrmUIEvent.
    ''' </summary>
    Private inti As Integer
    ''' <summary>
    ''' Loop index over the validation rows returned by the child-record check in FnDeleteFrmDB.
    ''' </summary>
    Private IntVald As Integer

#End Region

#Region "Init Clauses"
    ''' <summary>
    ''' Builds the first reply for the screen: it loads the event values, parses the request into
    ''' dsRtn, opens and closes a connection under strUnqID, and returns "-1" with the serialised
    ''' dsRtn. The local StrRet hides the field of the same name.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsLclRtn As New DataSet
            Dim StrRet(2) As String
            dsLclRtn.DataSetName = "DETAIL"
            ' The parse into the local DETAIL DataSet sets the event fields; strconn and strUnqID
            ' must be filled before FuncCreateConnection below can use them.
            Call FnAssgnEvToStr(strXml, ColnEntVar, dsLclRtn)
            ' Second parse of the same XML, this time into the shared dsRtn that is sent back.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' The connection is closed straight after it is opened; only the returned flag is kept
            ' in tranmode1.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncCloseConnection(strUnqID)
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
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
    ''' Loads request-level state into the class fields: it parses the XML into ColnEntVar and the
    ''' given DataSet, reads the connection string, then picks menu, user, date-time, language,
    ''' operation tag, branch and screen id out of the event collection. Each XML entry point must
    ''' call it before opening a connection, because strconn and strUnqID come from here.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsEvt As DataSet)
        Try
            ' Parses into the ColnEntVar field, not the Coln parameter, so the field is what later
            ' reads and writes use.
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEvt, strerrmsg, _ScrXmlSchema)
            strconn = objBbkConfig.GetCnStr
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' The unique id is the plain concatenation of user, menu and date-time. For example,
            ' user "U1", menu "M5" and time "10 30" give "U1M510 30", which the next line turns
            ' into "U1M51030".
            strUnqID = strCrtdBy + StrMnuId + strCrtdDtTime
            ' Spaces are removed, so two requests whose values differ only in spacing share one
            ' key.
            strUnqID = Replace(strUnqID, " ", "")
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Function and sub"
    'DB Related Functions
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Saves the benefit record. It reads branch, employee number and benefit id from the first
        ' EMPLFC row and the primary key from TBLCONTROLDEF. "NC" or "GC" inserts through
        ' FnInsBenifitMst, and "MC" updates through FnUpdateBFMst, each in its own ReadCommitted
        ' transaction. A DAL result of "-1" commits and returns "-1". Any other result rolls back,
        ' returns "0" and appends the P006 text. Any other operation tag writes nothing and only
        ' returns the reply XML.
        Try
            Dim StrChrgId As String
            Dim StrChargLine As String
            Dim strAdds As String
            Dim strEntRecInfo As String
            Dim strIndiv As String
            Dim strEmpStp As String
            Dim FreezAcctID As String
            Dim strApprv As String
            Dim strReject As String
            Dim strEvNtrt_Data, strchrgXml, strAttr As String
            Dim strRateXml As String
            Dim intIdx As Integer
            Dim StrCrtdByLcl As String
            Dim StrCrtdDt As String
            Dim strActMode, strGenID As String
            Dim s1, s21, s22, strOprtnLcl As String
            Dim strAddsXml As String
            Dim strShrId As String
            Dim dsShare As New DataSet
            Dim dsChrg As New DataSet
            Dim dsAddress As New DataSet
            Dim dsBen As New DataSet
            Dim strMemshipNo As String = "0"
            StrCommitFld = "-1"
            ' The first parse fills the event fields and ds; the second one below fills dsRtn,
            ' which is what the branches read and serialise.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            Dim strEmp, strnm, StrBenefitID As String
            ' Reads Rows(0) without checks, so an EMPLFC or TBLCONTROLDEF table without rows
            ' throws here; the exception is rethrown and the Finally block still closes the
            ' connection.
            StrBrId = dsRtn.Tables("EMPLFC").Rows(0).Item("BranchId")
            strEmp = dsRtn.Tables("EMPLFC").Rows(0).Item("EmpNo")
            StrBenefitID = dsRtn.Tables("EMPLFC").Rows(0).Item("BenefitID")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Screen key as "branch|employee". For example, branch "01" and employee "E7" give
            ' "01|E7".
            strScrMnVal = dsRtn.Tables("EMPLFC").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("EMPLFC").Rows(0).Item("EmpNo")
            ' The connection is opened only after the key values are read. The early Returns in
            ' both branches still pass through the Finally block that closes it.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "NC" = True Or strOPRTN = "GC" = True Then
                strScrMnVal = dsRtn.Tables("EMPLFC").Rows(0).Item("BranchId") + "|" + dsRtn.Tables("EMPLFC").Rows(0).Item("EmpNo")
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The whole dsRtn, every table of the screen, is serialised and sent to the insert
                ' together with the employee and benefit id.
                strchrgXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnInsBenifitMst(strUnqID, strEmp, StrBenefitID, strchrgXml)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    ' On success the message is appended under code P020 with the P020 resource
                    ' text in the user's language, and only then is the transaction committed.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    ' On failure the message carries code P020 but the P006 resource text, and the
                    ' transaction is rolled back.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" = True Then
                ' For a modify the screen data is serialised before the transaction starts; the
                ' benefit id is read again from the same EMPLFC row.
                Dim strChgVal As String = objTDll.FnDSToXML(dsRtn)
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                Dim strBenid As String = dsRtn.Tables("EMPLFC").Rows(0).Item("BenefitID")
                strLclRet = objdal.FnUpdateBFMst(strUnqID, strEmp, strBenid, strChgVal)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    ' A successful update reports P001 rather than the P020 used by the insert
                    ' path.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            End If
            ' Reached only for operation tags other than NC, GC and MC; StrRet(0) is not set on
            ' this path.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' strtxnflag is compared here as "Y"; when it matches, the transaction on strUnqID is
            ' rolled back before the connection is closed.
            If strtxnflag = "Y" = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Runs the DAL child-approval check for the first customer and share-account rows and reports
    ''' each problem row as an ERROR message. The outcome goes back through the ByRef strLclRet:
    ''' slot 0 becomes "0" and slot 1 the accumulated message when the check returns rows. The
    ''' strUnqID parameter hides the field of the same name.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet As String()) As String()
        Try
            Dim strDate As String
            Dim DsLcl As DataSet
            Dim intChy As Integer
            Dim intcnt As Integer
            Dim strShareID, strActID As String
            Dim StrRetErr(2) As String
            Dim strMsg As String
            ' The business date comes from the event collection, so ColnEntVar must already hold
            ' the current request.
            strDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strActID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
            StrRetErr = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strActID, strDate)
            ' A failing result already in the caller's array seeds strerrmsg, so new errors are
            ' appended after the earlier message.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            DsLcl = New DataSet
            ' Only a "0" status from the check carries error rows; any other status leaves
            ' strLclRet as the caller passed it.
            If StrRetErr(0) = "0" Then
                DsLcl = objTDll.FnXMLToDS(StrRetErr(1), "")
                ' Upper bound is Count - 1, so an empty result table runs the loop zero times and
                ' strLclRet stays unchanged.
                intChy = DsLcl.Tables(0).Rows.Count - 1
                For intcnt = 0 To intChy
                    strLclRet(0) = StrRetErr(0)
                    ' Each row's ERRORNO selects a resource text, and its VALUE is filled into
                    ' that text's parameter before it is appended.
                    strerrmsg1 = objTDll.FNReadResource(DsLcl.Tables(0).Rows(intcnt)("ERRORNO"), strlang, "MSG")
                    strMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsLcl.Tables(0).Rows(intcnt)("VALUE"), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsLcl.Tables(0).Rows(intcnt)("ERRORNO"), "ERROR", strMsg, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    'DB Related Functions
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Loads screen data by operation tag: M or V reads an existing benefit, N prepares a new
        ' one, G restores a draft, U loads a record awaiting authorisation, and H loads a customer
        ' from history. After the branch it sets evTaskName to "ChkLstBoxLoad" and returns dsRtn
        ' as XML, except in the M and V branch, which returns earlier with ds.
        Try
            Dim dt As DataTable
            Dim strAddFmt, strAddSch, strAddsXml, dsAdds As String
            Dim strAdds(), strPhonNo, strRepCntry, strRefId, StrSurTyp, strIndiv, strGrdTyp, strKinmntyp, strRecDt, strShrId, strDepTitle As String
            Dim strMemNo, strIntDt, strKinAdr, strAddsId, strPhn, strPhnNo, strCntCde, strAreaCde, stredVal, strNmnID, stredName As String
            Dim strNmeTyp, strNmevRef, strAcctId, strBenifitid, StrDepId, strTitle, StrDepLName, StrRln, stredID As String
            Dim dtDep, strEffDt, stredModNo, strMemSince, strMemDt As String
            Dim strEmp, strLFCTyp, strstDt As String
            Dim dsData As DataSet
            Dim dsAddResult As DataSet
            Dim dsPhResult As DataSet
            Dim dsPhn As DataSet
            Dim strLclId As String
            Dim intIdx As Integer
            Dim dsAddLcl As DataSet
            Dim strLeavdt, strjionDt, stradd, strAreavl, strCntvl, st As String
            Dim dsName, dsKin, dsEdu, dsMarrd, dsNomn, dsLFC, dsLTA As DataSet
            ' ds and dsRtn each get their own parse of the same request. The M and V branch writes
            ' into ds, while the other branches work on dsRtn.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("EMPLFC").Rows(0).Item("BranchId")
            strEmp = dsRtn.Tables("EMPLFC").Rows(0).Item("EmpNo")
            ' Leave type and surrender date are read for every tag but used only by the N branch's
            ' leave-day calculation.
            strLFCTyp = dsRtn.Tables("EMPLFC").Rows(0).Item("LFCSurrLEvTyp")
            strstDt = dsRtn.Tables("EMPLFC").Rows(0).Item("LFCSurrDt")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Here the screen key is the branch alone, unlike the "branch|id" form used by save
            ' and delete.
            strScrMnVal = dsRtn.Tables("EMPLFC").Rows(0).Item("BranchId")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" = True Or strOPRTN = "V" = True Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                'Fill Funtion
                Dim dsRetBen As New DataSet
                Dim dsBen As New DataSet
                Dim strBen As String
                strBenifitid = dsRtn.Tables("EMPLFC").Rows(0).Item("BenefitID")
                ' Selects the stored benefit for this employee and benefit id; "-1" means a row
                ' came back in slot 1 as XML.
                strLclRet = objdal.FnSelBenefitDetl(strUnqID, strEmp, strBenifitid)
                If strLclRet(0) = "-1" Then
                    Dim dsrtnMst As New DataSet
                    Dim dsLMst As New DataSet
                    ' The first row of the first returned table is copied column by column into
                    ' the first EMPLFC row of ds. Any column missing on either side throws and
                    ' aborts the fetch.
                    dsrtnMst = objTDll.FnXMLToDS(strLclRet(1), "")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCTyp") = dsrtnMst.Tables(0).Rows(0).Item("LFCTyp")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCSancDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCSancDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCBlk") = dsrtnMst.Tables(0).Rows(0).Item("LFCBlk")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCBlkStDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCBlkStDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCBlkEndDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCBlkEndDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCWthFam") = dsrtnMst.Tables(0).Rows(0).Item("LFCWthFam")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCTotMem") = dsrtnMst.Tables(0).Rows(0).Item("LFCTotMem")
                    ds.Tables("EMPLFC").Rows(0).Item("LTAAmt") = dsrtnMst.Tables(0).Rows(0).Item("LTAAmt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCDomicPla") = dsrtnMst.Tables(0).Rows(0).Item("LFCDomicPla")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCFrmPlc") = dsrtnMst.Tables(0).Rows(0).Item("LFCFrmPlc")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCToPlc") = dsrtnMst.Tables(0).Rows(0).Item("LFCToPlc")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCFrmDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCFrmDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCToDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCToDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCAdv") = dsrtnMst.Tables(0).Rows(0).Item("LFCAdv")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCSurrDay") = dsrtnMst.Tables(0).Rows(0).Item("LFCSurrDay")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCSurrDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCSurrDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCSurrLEvTyp") = dsrtnMst.Tables(0).Rows(0).Item("LFCSurrLEvTyp")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCLevFrmDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCLevFrmDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCLevToDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCLevToDt")
                    ds.Tables("EMPLFC").Rows(0).Item("LFCCarryDt") = dsrtnMst.Tables(0).Rows(0).Item("LFCCarryDt")
                    ds.Tables("EMPLFC").Rows(0).Item("Balance") = dsrtnMst.Tables(0).Rows(0).Item("Balance")
                    ds.Tables("EMPLFC").Rows(0).Item("CurBaln") = dsrtnMst.Tables(0).Rows(0).Item("CurBaln")
                End If
                ' "0" from the select means no record: V017 is appended as a VALIDATION message
                ' and the method returns status "1" with the unchanged ds.
                If strLclRet(0) = "0" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
                ' Any status other than "0", including a failure that is neither "-1" nor "0",
                ' reaches this point and is reported as "-1".
                strLclRet(0) = "-1"
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                Return strLclRet
            ElseIf strOPRTN = "N" = True Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                Dim dsleav As New DataSet
                ' The DAL works out leave days for the employee, leave type and start date. The
                ' first cell of its first row becomes the Balance, and only on "-1".
                strLclRet = objdal.FnCalLvDays(strUnqID, strEmp, strLFCTyp, strstDt)
                If strLclRet(0) = "-1" Then
                    Dim dsLCha, dsShrMe As DataSet
                    dsShrMe = New DataSet
                    dsLCha = New DataSet
                    dsleav = objTDll.FnXMLToDS(strLclRet(1), "")
                    dsRtn.Tables("EMPLFC").Rows(0).Item("Balance") = dsleav.Tables(0).Rows(0).Item(0)
                End If
                Dim strLTAStr As String
                strLTAStr = "LFC"
                ' A new benefit id is "LFC" plus the next "LFC" sequence value, with no branch.
                ' FnGetAutoNum only reads the next value and does not run the SetNextValue step
                ' that FnSetAutoNum does. For example, a next value of "15" gives "LFC15".
                dsRtn.Tables("EMPLFC").Rows(0).Item("BenefitID") = strLTAStr + FnGetAutoNum(strUnqID, "LFC", "")
                ' A new benefit starts with zero LTA amount and zero advance.
                dsRtn.Tables("EMPLFC").Rows(0).Item("LTAAmt") = 0
                dsRtn.Tables("EMPLFC").Rows(0).Item("LFCAdv") = 0
                StrRet(0) = "-1"
            ElseIf strOPRTN = "G" = True Then
                'Draft
                strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                ' The draft store returns rows whose first cell is itself XML, so it is parsed
                ' twice. With no rows, dsRtn stays as parsed and StrRet(0) is not set.
                dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")
                If dsdraft.Tables(0).Rows.Count > 0 Then
                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                    ' dsRtn is replaced by a copy of the draft, so the primary key from the
                    ' request has to be written back into TBLCONTROLDEF.
                    dsRtn = dsdraft.Copy
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                    ' The hidden constitution type chooses the Fntask field group: "Individual"
                    ' gives "I", and any other value, including DBNull, gives "O".
                    If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                        strIndiv = "I"
                    Else
                        strIndiv = "O"
                    End If
                    ' Only "Member" and "Non Member" rebuild TBLOMTASK. For any other customer
                    ' type FntaskMember is skipped, and Fntask appends to whatever TBLOMTASK the
                    ' draft contained.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", "")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If
                    ' Tag "G" is neither U, H nor AM, so Fntask marks the field group editable.
                    Fntask(dsRtn, strOPRTN, strIndiv)
                    StrRet(0) = "-1"
                End If
            ElseIf strOPRTN = "U" = True Then
                ' A record awaiting authorisation is stored the same nested way as a draft: XML
                ' inside the first cell of the first row.
                strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                dss = objTDll.FnXMLToDS(strLclRet(1), "")
                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                    strIndiv = "I"
                Else
                    strIndiv = "O"
                End If
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    ' Members get mode "U", which FntaskMember turns into read-only; non-members
                    ' get "" because the HideMemDet branch does not look at the mode.
                    FntaskMember(dsRtn, "Mem", strOPRTN)
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem", "")
                End If
                Fntask(dsRtn, strOPRTN, strIndiv)
                ' Record status for the U view is set with "N","N", while the H branch below
                ' passes "Y","N".
                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
                Dim DsRec As New DataSet
                ' The last modification data of the customer is copied into the event collection,
                ' which FuncSetXMLString sends back with the reply.
                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                If StrRetLcl(0) = "-1" Then
                    DsRec = objTDll.FnXMLToDS(StrRetLcl(1), "")
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRec.Tables(0).Rows(0).Item("SendToEdit"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRec.Tables(0).Rows(0).Item("LstModBy"))
                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRec.Tables(0).Rows(0).Item("LstModDt"))
                End If
                StrRet(0) = "-1"
            ElseIf strOPRTN = "H" = True Then
                ' The history select returns several tables; the branch runs only when the first
                ' one is CUS_tCusMst, and otherwise dsRtn is returned as parsed.
                DsSel = objdal.FuncSAM_sSelCust_H(strUnqID, strPKID)
                If DsSel.Tables(0).TableName = "CUS_tCusMst" = True Then

                    Dim dtRem As DataTable
                    'remove necessary table
                    Dim dsRem As New DataSet

                    ' Tables are copied before being added because a DataTable can belong to only
                    ' one DataSet. Adding the original still owned by DsSel would throw.
                    dt = DsSel.Tables(0).Copy
                    dsRtn.Tables.Remove("CUS_tCusMst")
                    dsRtn.Tables.Add(dt)
                    'Fetch CUS_tShrAcctMst data
                    dt = DsSel.Tables("CUS_tShrAcctMst").Copy
                    dsRtn.Tables.Remove("CUS_tShrAcctMst")
                    dsRtn.Tables.Add(dt)
                    ' Dependents are sent as an attribute-format XML string in a single cell,
                    ' after the table is renamed ITEMDET.
                    If DsSel.Tables.Contains("CUS_tDependentDetl") = True Then
                        dt = DsSel.Tables("CUS_tDependentDetl").Copy
                        dsRem.Tables.Add(dt)
                        dsRem.Tables(0).TableName = "ITEMDET"
                        dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsRem)
                    End If
                    dss = New DataSet
                    ' CUS_tMemSubmittedId is read without a Contains check, so the history result
                    ' has to include it.
                    dt = DsSel.Tables("CUS_tMemSubmittedId").Copy
                    dss.Tables.Add(dt)
                    dss.Tables(0).TableName = "ITEMDET"
                    dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                    Dim dsLclAdd As New DataSet
                    ' Address rows are fetched by customer id under purpose "CUS" and, on "-1",
                    ' stored as attribute-format XML in TBLCONTROL.ADDRESS.
                    strAdds = objadd.FuncFetchAddDetail(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID"), "CUS", "")
                    If strAdds(0) = "-1" Then
                        dsLclAdd = New DataSet
                        dsLclAdd = objTDll.FnXMLToDS(strAdds(1), "")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsLclAdd)
                    End If
                    ' Charges replace the screen's table only when the history result has the
                    ' table and at least one row; otherwise the parsed charges stay.
                    If DsSel.Tables.Contains("CUS_tAcctCharges") = True Then 'if charges are included
                        If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                            dt = DsSel.Tables("CUS_tAcctCharges").Copy
                            dsRtn.Tables.Remove("CUS_tAcctCharges")
                            dsRtn.Tables.Add(dt)
                        End If
                    End If
                    Dim dsrtnMst As New DataSet
                    ' The constitution code is looked up again here, because history data has no
                    ' ConstypeHdn to decide "I" or "O" from.
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode"))
                    dsrtnMst = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsrtnMst.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strIndiv = "I"
                    Else
                        strIndiv = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", strOPRTN)
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If
                    Fntask(dsRtn, strOPRTN, strIndiv)
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                    strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
                    Dim DsRec As New DataSet
                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                    If StrRetLcl(0) = "-1" Then
                        DsRec = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsRec.Tables(0).Rows(0).Item("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsRec.Tables(0).Rows(0).Item("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsRec.Tables(0).Rows(0).Item("LstModDt"))
                    End If
                    StrRet(0) = "-1"
                End If
            End If
            ' Set for every tag, including tags that match no branch.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' No transaction is started on any fetch path, so only the connection needs closing.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' True only between FuncBeginTransaction and the explicit commit or rollback, so the
        ' Finally block rolls back only when an exception escapes in between.
        Dim BlnBegTran As Boolean
        Try
            ' Delete Function
            Dim DsDat As DataSet
            Dim strRefIDFld As String
            Dim StrDelRet(2) As String
            Dim StrRet(2) As String
            Dim strmsg, strParamMsg As String
            Dim strTblNmLcl As String
            Dim intcnt As Integer
            Dim strRetCusActSts As String
            StrDelRet(0) = "-1"
            StrRet(0) = "-1"
            DsDat = New DataSet
            strRetCusActSts = "-1"
            StrCommitFld = "-1"
            ' The first table of the parsed DataSet is expected to carry BrId and CusID, and
            ' CUS_tCusMst must have MemLName.
            Call FnAssgnEvToStr(strXml, ColnEntVar, ds)
            StrBrId = ds.Tables(0).Rows(0).Item("BrId")
            strCusId = ds.Tables(0).Rows(0).Item("CusID")
            strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Screen key "branch|customer", for example "01|C9", which is written into TBLCONTROL
            ' together with the menu id.
            strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId 'need to consider menuid
            StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName") 'This to be sent in the process message
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            ' The DataSet is serialised again, so the master delete below gets the XML as it
            ' stands after the second parse.
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
            BlnBegTran = True

            ' The DAL returns a single status string. "-1" leads to the child-record check first;
            ' any other value skips it and goes straight to the pending-record and master deletes.
            strRetCusActSts = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            If strRetCusActSts = "-1" Then
                ' Existing child records block the delete. Each returned row becomes a VALIDATION
                ' message, and the commit flag is set to "0" so everything rolls back.
                StrDelRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                If Not StrDelRet(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If Not StrDelRet(0) = "-1" Then
                    DsDat = objTDll.FnXMLToDS(StrDelRet(1), "")
                    For IntVald = 0 To (DsDat.Tables(0).Rows.Count - 1)
                        strmsg = objTDll.FNReadResource(DsDat.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        strParamMsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(DsDat.Tables(0).Rows(IntVald)("VALUE"), strmsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, DsDat.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strParamMsg, "")

                        StrDelRet(0) = "0"
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' Pending authorisation rows for this screen key are removed before the master
                    ' row; the master delete runs only if that step returns "-1".
                    StrDelRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not StrDelRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrDelRet(0) = "-1" Then
                        StrDelRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If Not StrDelRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrDelRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            StrDelRet(0) = "-1"
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            ' A failed master delete returns its own message, which replaces the
                            ' accumulated strerrmsg rather than being appended to it.
                            strerrmsg = StrDelRet(1)
                            StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        ' When the pending-row delete fails, E001 is appended and slot 0 becomes
                        ' "1". The caller still receives "0" below, because the commit flag
                        ' decides the returned status.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrDelRet(0) = "1" 'Trying to delete the released records
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                ' Same pending-row then master delete sequence as the branch above, without the
                ' child-record check.
                StrDelRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If Not StrDelRet(0) = "-1" Then
                    StrCommitFld = "0"
                End If
                If StrDelRet(0) = "-1" Then
                    StrDelRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If Not StrDelRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrDelRet(0) = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        StrDelRet(0) = "-1"
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = StrDelRet(1)
                        StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrDelRet(0) = "1" 'Trying to delete the released records
                    StrDelRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If
            ' Commits only when every step left the flag at "-1". The returned slot 0 reflects
            ' commit ("-1") or rollback ("0"), while slot 1 carries the message XML from whichever
            ' path ran.
            If StrCommitFld = "-1" Then
                objtxn.FuncCommitTransaction(strUnqID)
                BlnBegTran = False
                StrRet(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                BlnBegTran = False
                StrRet(0) = "0"
            End If

            StrRet(1) = StrDelRet(1)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If BlnBegTran = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Try
            Dim Dscc As DataSet
            Dim slstcolnvalue As New Collection
            Dim dslist As New DataSet
            Dim Objcoll As New Collection
            Dim slstcdesc, strMsgID, strlstcval, strLclBrId, strdata, StrRetXml As String
            ' Loads event fields and ds; this method does not parse into dsRtn.
            Call FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then
                ' When the row is missing or PrdID is DBNull, "Manual" is sent. When the column
                ' itself is absent, strPrdId keeps whatever value an earlier call left in the
                ' field.
                If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
                    If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                        If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) = True Then
                            strPrdId = "Manual"
                        Else
                            strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                        End If
                    Else
                        strPrdId = "Manual"
                    End If
                End If
                ' Parameter names and values go in two collections added in the same order, so
                ' position 1 in one matches position 1 in the other.
                slstcolnvalue.Add("@P_PrdID")
                Objcoll.Add(strPrdId)
            End If
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Objcoll, slstcolnvalue)
            StrRetXml = objTDll.FnDSToXML(DsObj)
            Return StrRetXml
        Catch ex As Exception
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    'UI Event Handling
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
        ' Handles a UI control event. TXTConstCode looks up the constitution, CBOCustomerType
        ' rebuilds the member fields, and TXTPrdID validates the product and loads its charge ids.
        ' Unknown controls only get the rebuilt reply. The result is the strLclRet field: "-1"
        ' unless a lookup failed, with the reply XML in slot 1.
        Try
            Dim StrRet(2) As String
            Dim dsConst As New DataSet
            Dim strIndiv, strmsg As String
            Dim CntCode As Object

            ' strLclRet is a shared field, so its status is reset before each event.
            strLclRet(0) = "-1"
            Call FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
            strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
            ' ConstCode is kept as Object, so a DBNull value compared with "" throws rather than
            ' skipping the lookup.
            CntCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If (CntCode <> "" And ctrlname = "TXTConstCode") Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, CntCode)
                ' An empty lookup result is treated as an unknown code: status "0" and the V002
                ' path below.
                If strLclRet(1) = "" Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    dsConst = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' The looked-up type is saved into the hidden ConstypeHdn, which later product
                    ' events and the G and U fetches read.
                    If dsConst.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                        strIndiv = "I"
                    Else
                        strIndiv = "O"
                    End If
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsConst.Tables(0).Rows(0).Item("ConstType")
                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem", "")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If
                    Fntask(dsRtn, "", strIndiv)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"
                    ' The caption of CUS_tCusMst.ConstCode from the screen caption XML fills the
                    ' V002 message parameter.
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' A customer type change recomputes the member fields and always uses the individual
            ' field group ("I").
            If ctrlname = "CBOCustomerType" = True Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                    FntaskMember(dsRtn, "Mem", "")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem", "")
                End If
                Fntask(dsRtn, "", "I")
            End If

            ' Product checks run only for the TXTPrdID control and a non-empty product id;
            ' strPrdId was read from the first share-account row above.
            If (strPrdId <> "") And (ctrlname = "TXTPrdID") Then
                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                If strLclRet(0) = "-1" Then

                    Dim dsShrMem As New DataSet
                    ' Share member type details fill the repatriation flag and the short
                    ' description; with no tables returned, this part is skipped.
                    dsShrMem = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                    If dsShrMem.Tables.Count > 0 = True Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsShrMem.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsShrMem.Tables(0).Rows(0).Item("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strIndiv = "I"
                        Else
                            strIndiv = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", "")

                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem", "")

                        End If
                        Fntask(dsRtn, "", strIndiv)
                    End If

                    ' The charge ids of the product are fetched. Slot 0 is compared numerically
                    ' with -1, so "-1" matches.
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                    If strChargeID(0) = -1 = True Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        ' The column is cleared first so the concatenation below does not add to
                        ' the charge ids that arrived with the request.
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""
                        ' Charge ids replace the existing ChargeId with "|" between them
                        ' and none after the last. C1, C2 and C3 give "C1|C2|C3".
                        For inti = 0 To (dsChrgTmp.Tables(0).Rows.Count - 1)
                            If (dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1) Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                            End If
                        Next
                    End If
                    ' A valid product returns "-1" even when the charge id fetch did not succeed.
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmsg = FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmsg, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            ' Slot 1 is overwritten with the full reply XML, so the V002 text set above reaches
            ' the caller only inside that XML.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return (strLclRet)
        Catch ex As Exception
            Throw

        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends one TBLOMTASK row for each of 17 dependent and profile controls. Flags go in the
    ''' order enable, visible, read-only, row-hide, clear. Editable individual: y,y,n,n. Editable
    ''' other: n,n,n,y (hidden row). Read-only individual: n,y,y,n. Read-only other: n,n,y,y.
    ''' TBLOMTASK must already exist with its columns, which FntaskMember creates. Rows land in the
    ''' DataSet passed in, and callers ignore the return value.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Try
            Dim IsNewRow As Boolean = False
            ' Authorisation view ("U") and history view ("H") both become read-only.
            If strmode = "U" = True Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" = True Then
                strmode = "ReadOnly"
            End If
            ' "AM" adds rows making the constitution and product fields enabled, visible and
            ' read-only, before the mode test below.
            If strmode = "AM" = True Then
                Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
            End If
            If strmode <> "ReadOnly" = True Then
                ' "I" (individual constitution) shows the group; any other value hides it and its
                ' rows.
                If strCons = "I" = True Then

                    Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)

                    Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)

                Else

                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)

                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)

                End If

            Else
                ' In read-only mode individuals still see the fields as read-only, while other
                ' constitutions get them hidden.
                If strCons = "I" = True Then

                    Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)

                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)

                Else

                    Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)

                    Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)


                End If

            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Recreates TBLOMTASK with its seven string columns and one empty first row, then adds rows
    ''' for the member-only controls. "Mem" shows them (read-only for modes U and H), "NonMem" hides
    ''' them and their rows, and any other type leaves only the empty row. The repatriation fields
    ''' follow CUS_tShrAcctMst.WhetherRepatriate.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Try
            Dim IsNewRow As Boolean = False
            Dim dr As DataRow
            Dim dc As DataColumnCollection
            Dim strcust As String
            'Clearing the task table
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            ' This empty first row stays as row 0 with blank CTLID, because FnTaskGroup is called
            ' with IsNewDataRow True and appends after it.
            dr = ds.Tables("TBLOMTASK").NewRow()
            ds.Tables("TBLOMTASK").Rows.Add(dr)
            dc = ds.Tables("TBLOMTASK").Columns
            dc.Add("CTLID", System.Type.GetType("System.String"))
            dc.Add("ENABLE", System.Type.GetType("System.String"))
            dc.Add("VISIBLE", System.Type.GetType("System.String"))
            dc.Add("READONLY", System.Type.GetType("System.String"))
            dc.Add("ROWHIDE", System.Type.GetType("System.String"))
            dc.Add("CLEARCTL", System.Type.GetType("System.String"))
            dc.Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
            strcust = ""
            If strCusType = "Mem" = True Then
                strcust = "ShowMemDet"
            ElseIf strCusType = "NonMem" = True Then
                strcust = "HideMemDet"
            Else
                strcust = ""
            End If
            If strmode = "U" = True Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" = True Then
                strmode = "ReadOnly"
            End If
            ' Only "ShowMemDet" and "HideMemDet" add rows; the empty-string case adds nothing
            ' beyond the blank row.
            If strcust = "ShowMemDet" = True Then
                If strmode = "ReadOnly" = True Then
                    Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                    ' The value is compared with "Yes" exactly, so any other text, including "No",
                    ' hides the landing and leaving fields.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                    Else
                        ' With no repatriation these six controls get row-hide "y" and visible
                        ' "n", so their whole rows disappear.
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If
                Else
                    ' Editable mode uses the same visibility as read-only mode above but with
                    ' enable "y".
                    Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)

                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then

                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                        Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    End If
                End If
            ElseIf strcust = "HideMemDet" = True Then
                ' Non-members get every member control hidden with its row. The mode is not
                ' checked here, so the U and H views look the same as editable ones.
                Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "tk_task Function"

    ''' <summary>
    ''' Schema XML passed to every FuncGetXMLString call and copied into objBL, so it needs to be
    ''' set before the first request.
    ''' </summary>
    Public Property ScrXmlSchema() As String
        Get
            Return _ScrXmlSchema
        End Get
        Set(ByVal value As String)
            _ScrXmlSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Caption XML used by FnReadCaption to put the field caption into V002 messages.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property
#End Region

#Region "Seq No Generation"
    ''' <summary>
    ''' Returns the next value of a sequence as a string. When GetCurrentValue returns "", the
    ''' sequence is first initialised with the literal settings shown and its first value is taken
    ''' with prefix and suffix. Otherwise the next value is taken for the location, and prefix and
    ''' suffix are not passed on. The strUnqID parameter hides the field of the same name.
    ''' </summary>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
        Try
            Dim strXml, strVal As String
            Dim dsSeq As DataSet
            With objseq
                strXml = .GetCurrentValue(strUnqID, Purpose, "")
                If strXml = "" = True Then
                    .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                    strVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    dsSeq = objTDll.FnXMLToDS(strVal, "")
                    ' The value is the "Value" column of the first row; an empty result table
                    ' throws here.
                    Return dsSeq.Tables(0).Rows(0).Item("Value")
                End If
                strVal = .GetNextValue(strUnqID, Purpose, strlocation)
                dsSeq = objTDll.FnXMLToDS(strVal, "")
                Return dsSeq.Tables(0).Rows(0).Item("Value")
            End With
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Writes one control-state row into TBLOMTASK. Chr(0), the default for each flag, means "not
    ''' given" and is stored as "". With IsNewDataRow True the row index becomes Count and a row is
    ''' appended; otherwise the last existing row is overwritten, which throws when the table is
    ''' empty. For example, with one row the index becomes 1, Count 1 &lt;= 1 adds a row, and row 1
    ''' is written.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Chr(0), Optional ByVal yRnVisible As Char = Chr(0), Optional ByVal yRnReadOnly As Char = Chr(0), Optional ByVal yRnRowHide As Char = Chr(0), Optional ByVal yRnClearCtl As Char = Chr(0), Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim intRowCnt As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            Dim dRCtlTask As DataRow

            If IsNewDataRow = True Then
                intRowCnt = intRowCnt + 1
                ' Adds a row only when the computed index is past the end; with IsNewDataRow this
                ' always holds, since the index equals Count.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intRowCnt Then
                    dRCtlTask = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dRCtlTask)
                End If
            End If

            ' The control id is written first; the flag columns below must exist, as FntaskMember
            ' creates them.
            dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CTLID") = CtlID

            'ENABLE
            If yRnEnable <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ENABLE") = ""
            End If

            'VISIBLE
            If yRnVisible <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("VISIBLE") = ""
            End If

            'READONLY
            If yRnReadOnly <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("READONLY") = ""
            End If

            'ROWHIDE
            If yRnRowHide <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("ROWHIDE") = ""
            End If
            'CLEARCTL
            If yRnClearCtl <> Chr(0) Then
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("CLEARCTL") = ""
            End If

            'FOCUSTOCTRL
            If FocusToCtlID <> Nothing Then
                ' VB treats a Nothing string as equal to "", so both Nothing and an empty focus id
                ' store "".
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intRowCnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Takes the next sequence value and stores it back through SetNextValue. When that result has
    ''' Changed other than "0", the value returned by the store replaces the one read. For example,
    ''' next "16" with Changed "1" and Value "17" returns "17". Without tables or rows the function
    ''' returns Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim strFldVal As String
            Dim dsSeq As New DataSet
            Dim dsFromDb As New DataSet
            With objseq
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If dsSeq.Tables.Count > 0 = True Then
                    If dsSeq.Tables(0).Rows.Count > 0 = True Then
                        strFldVal = dsSeq.Tables(0).Rows(0).Item("Value")
                        dsFromDb = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strFldVal, strPurpose, "", strBranchID), "")
                        ' SetNextValue's result must contain a row with a Changed column, or this
                        ' line throws.
                        If dsFromDb.Tables(0).Rows(0).Item("Changed") <> "0" Then
                            strFldVal = dsFromDb.Tables(0).Rows(0).Item("Value")
                        End If
                        Return strFldVal
                    End If
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the next sequence value without calling SetNextValue. With no rows it returns Nothing,
    ''' and with no tables Tables(0) throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBranchID As String)
        Try
            Dim strFldVal As String
            Dim dsSeq As New DataSet
            Dim dsFromDb As New DataSet
            With objseq
                dsSeq = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBranchID), "")
                If dsSeq.Tables(0).Rows.Count > 0 = True Then
                    strFldVal = dsSeq.Tables(0).Rows(0).Item("Value")
                    Return strFldVal
                End If
            End With
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds audit and approval columns to the ITEMDET table of an address XML according to the
    ''' operation tag, then returns it in attribute format. NC and GC get approval, purpose and ids;
    ''' MC gets modified by and date; A gets approval, purpose and ids; every tag gets created by
    ''' and date. It uses the strUnqID and StrMnuId fields, so FnAssgnEvToStr must have run for the
    ''' current request.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
        Try
            Dim DsLcl As New DataSet
            Dim strApprv As String()
            Dim strXml As String
            Dim intIdx As Integer
            Dim dt As New DataTable
            Dim LstApprdDet() As String
            Dim StrRet(2) As String
            DsLcl = objTDll.FnXMLToDS(strAddsXml, "")
            If Oprtn = "NC" = True Or Oprtn = "GC" = True Then
                strApprv = objuna.FnChkApprv(strUnqID, StrMnuId)
                ' An approval check returning "0" stamps the rows as auto-approved: approver
                ' "Auto", approved, not rejected, not sent to edit.
                If strApprv(0) = "0" = True Then
                    FnAssignToDS(DsLcl, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(DsLcl, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(DsLcl, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(DsLcl, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(DsLcl, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Empty values are skipped by FnAssignToDS, so these columns are only added.
                    ' On existing rows a new column stays DBNull, while a column that was already
                    ' there keeps its old value.
                    FnAssignToDS(DsLcl, "LSTAPPRVDBY", "", "ITEMDET")
                    FnAssignToDS(DsLcl, "LSTAPPRVDDT", "", "ITEMDET")
                    FnAssignToDS(DsLcl, "APPROVE", "N", "ITEMDET")
                    FnAssignToDS(DsLcl, "REJECT", "", "ITEMDET")
                    FnAssignToDS(DsLcl, "SENDTOEDIT", "Y", "ITEMDET")
                End If

                ' Purpose, key id and sub id tie the address rows to their owner record.
                FnAssignToDS(DsLcl, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(DsLcl, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(DsLcl, "SUBID", SubID, "ITEMDET")

            Else
                ' A modify stamps only the modifier and date; approval columns stay as they
                ' arrived.
                If Oprtn = "MC" = True Then
                    FnAssignToDS(DsLcl, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(DsLcl, "LSTMODDT", AccessdDt, "ITEMDET")


                ElseIf Oprtn = "A" = True Then
                    strApprv = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strApprv(0) = "0" = True Then

                        FnAssignToDS(DsLcl, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(DsLcl, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(DsLcl, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(DsLcl, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(DsLcl, "SENDTOEDIT", "N", "ITEMDET")

                    Else
                        ' For "A" without auto-approval the rows are still marked approved, but no
                        ' approver or approval date is written.
                        FnAssignToDS(DsLcl, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(DsLcl, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(DsLcl, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(DsLcl, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(DsLcl, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(DsLcl, "SUBID", SubID, "ITEMDET")

                End If
            End If
            ' Created by and date are written for every tag, including MC, so an existing CRTDBY
            ' column is overwritten with the current user whenever AccessdBy is non-empty.
            FnAssignToDS(DsLcl, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(DsLcl, "CRTDDT", AccessdDt, "ITEMDET")

            strXml = objTDll.FnXMLInAttrFrmt(DsLcl)
            Return strXml
        Catch ex As Exception
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Adds the column when missing and writes the value into every row; an empty value only adds
    ''' the column. TblNumber is a String, so it is looked up as a table name, and callers here pass
    ''' "ITEMDET". A table with no rows only gets the column.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        Try
            Dim intRow As Integer
            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) = True Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            Else
                For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString
                    End If
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    'Below two functions assign header and detail values
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        ' Adds the column without checking for it, so a column of that name already present makes
        ' DataColumnCollection.Add throw. Only row 0 is set, so the first table needs at least one
        ' row.
        Try
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Same result as FnAssignToDS, but it finds the column by scanning the column names one by one
    ''' instead of calling Columns.Contains.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim intIdx As Integer
        Dim Colflg As Boolean = False
        Try
            For intIdx = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                If DSet.Tables(StrTblNum).Columns(intIdx).ColumnName = strItmName = True Then
                    Colflg = True
                    Exit For
                End If
            Next
            ' The column is added as String only when the scan found no column of that name.
            If Colflg = False = True Then
                DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
            End If
            For intIdx = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                ' An empty value leaves every row's current content in place.
                If strItmVal <> "" Then
                    DSet.Tables(StrTblNum).Rows(intIdx).Item(strItmName) = strItmVal.ToString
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
