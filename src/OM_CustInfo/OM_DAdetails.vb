' Serves one customer-master and DA-details screen. Each public entry point gets the framework's
' XML and first calls FnAssgnEvToStr, which sets the per-call fields (connection string, operation
' tag, language, user key). It then parses the screen data into the shared DataSets ds and dsRtn
' and calls data-access objects under a connection keyed by strUnqID. Results go back as string
' arrays: index 0 holds a status ("-1" success, "0" failure, "1" validation), and index 1 holds
' the rebuilt screen XML with the messages gathered in strerrmsg. Fntask, FntaskMember and
' FnTaskGroup fill a TBLOMTASK table with one row per control, giving that control's enable,
' visibility, read-only and row-hide state.
Option Explicit On

Imports System.Runtime.CompilerServices
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.BL_CustInfo
Imports System.Data.SqlClient
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Namespace OM_CustInfo
''' <summary>
''' Holds all working data in instance fields rather than locals, so each public method overwrites
''' what the previous call left there, and helper methods read the fields the entry point has just
''' set.
''' </summary>
Public Class OM_DAdetails


#Region "Member Variables"

    ''' <summary>
    ''' This instance is used only by the "U" fetch path. The separate objuna instance below serves
    ''' the queue insert and delete calls.
    ''' </summary>
    Dim objUnAuth As New TTUnAuthorized
    Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objBL As New clsBL_CustomerMaster
    Dim objdraft As New DAL_Draft
    Dim objdal As New clsDAL_DAdetails
    Dim ObjWELNONO As New DAL_WELNONO.clsWELNONO
    Dim objTDll As New StrManip
    Dim objWELNONOGEN As New clsWELNONOGEN
    Dim objXMLMsg As New clsXMLMessage
    ''' <summary>
    ''' Opens, commits, rolls back and closes database work by the string key strUnqID. A method
    ''' must call FuncCreateConnection with the same key before any transaction or data-access call
    ''' that passes it.
    ''' </summary>
    Dim objtxn As New DAComCon
    Dim objseq As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objadd As New DAL_Address
    ''' <summary>
    ''' Event collection filled from the framework XML. FnRtnEntColValue reads event values such as
    ''' evMnuId and evOprtnTag from it, and FuncSetXMLString writes it back into every reply.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim _ParentMnuId As String          'Parent Menu ID
    Dim _ScrXmlSchema As String          'Screen Xml Schema
    Dim _ParentXML As String
    Dim strScrChangXML As String        'Screen Change Xml 
    Dim _ScrXmlCaption As String
    Dim _ParentScrId As String
    '''Input Parameters
    Dim strCrtdBy As String             'User ID
    Dim StrMnuId As String              'Menu ID
    Dim strerrmsg1 As String
    Dim SelectedItems As String
    Dim StrChrgId As String
    Dim strapprove As String
    Dim strPKID As String               'Primary key
    Dim StrBrId As String               'Branch ID
    Dim strchecksum As String           'Check Sum
    ''' <summary>
    ''' Holds "-1" while every step of a save or delete has succeeded. Any failing step sets it to
    ''' "0", which later decides between commit and rollback.
    ''' </summary>
    Dim StrCommitFld As String          'Commit Field
    Dim stradd As String
    Dim strCrtdDtTime As String         'Date and time 
    Dim strerrmsg As String
    Dim strlang As String               ' Language
    Dim strTblName As String            'Table Name
    Dim strOPRTN As String              'Operation
    ''' <summary>
    ''' Connection and transaction key for the current request, rebuilt by every FnAssgnEvToStr call
    ''' from user ID, menu ID and event date-time.
    ''' </summary>
    Dim strUnqID As String              'Unique id for each user
    Dim strScrMnVal As String
    Dim strMsgID As String              'Message ID (Error No)
    Dim StrFldNm As String
    Dim StrtblNm As String
    Dim mode As String
    Dim strconn As String
    Dim strPrdId As String
    Dim strKeyID As String
    Dim strRtn() As String = New String(1) {}
    Dim StrDispFld As String
    Dim strCusId As String
    Dim StrDaId As String
    Dim StrDaFactor As String
    Dim StrdaDt As String
    Dim StrMsgParam As String
    Dim strscreenxml As String
    Dim StrOprBrId As String
    Dim strtxnflag As String
    Dim strScrID As String
    Dim tranmode1 As Boolean
    Dim tranmode2 As Boolean
    ''' <summary>
    ''' Screen data parsed from the incoming XML. Most replies are rebuilt from this DataSet, so
    ''' changes made to it reach the UI.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim dsBy As New DataSet
    ''' <summary>
    ''' Second parse of the same request, filled by FnAssgnEvToStr. Delete, fetch-by-"M"/"V" and "U"
    ''' replies are built from this DataSet instead of dsRtn.
    ''' </summary>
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
    Dim DRW As DataRow
    Dim dradd As DataRow
    ''' <summary>
    ''' Declared with upper bound 2, so three slots exist. Only slot 0 (status) and slot 1 (XML) are
    ''' filled by the methods here.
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
    Dim StrSelChkLstItems As String()
    Dim strdisplayFlds As String
    Dim strLogDt As String
    Dim strUID As String
    Dim inti As Integer
    Dim IntVald As Integer
#End Region

    ''' <summary>
    ''' Parses the request into a local DataSet and then into dsRtn. It opens and closes the keyed
    ''' connection and returns status "-1" with the screen XML rebuilt from dsRtn.
    ''' </summary>
    Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsCtlVal As New DataSet
            Dim strRetArr(2) As String
            dsCtlVal.DataSetName = "DETAIL"
            'Assign the parameters into local variables
            FnAssgnEvToStr(strXml, ColnEntVar, dsCtlVal)
            'get the data from the consolidated xml for performing master data
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' FuncCreateConnection needs strUnqID and strconn, which only exist after
            ' FnAssgnEvToStr has run above.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

            objtxn.FuncCloseConnection(strUnqID)
            strRetArr(0) = "-1"
            strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strRetArr
        Catch
            Throw
        End Try
    End Function

#Region "Property"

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
#End Region

#Region "Form Life Cycle Functions"
    'Assign Event Values to Respective String Variables
    Private Function FnAssgnEvToStr(ByVal strXML As String,
                                    ByRef Coln() As Collection,
                                    ByRef dsEv As DataSet)
        ' Parses the request into dsEv through the class field ColnEntVar and loads the event
        ' values that every later step reads. For that reason each public method calls it before
        ' touching the connection or the operation tag.
        Try
            Call objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsEv, strerrmsg, _ScrXmlSchema)
            ' The connection string comes from configuration on every call, not from the request.
            strconn = objBbkConfig.GetCnStr()
            StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
            strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            ' Example: user "U1", menu "M5" and date-time "12 30" give "U1M512 30", which the next
            ' line turns into "U1M51230". The same user on the same menu and timestamp therefore
            ' shares one connection key.
            strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
            strUnqID = Replace(strUnqID, " ", "") 'Some times The CrtdDt Time Format Changes From The Frame Work that's Why THis Replace Function
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
        ' Saves DA details. "NC"/"GC" queue the record for authorisation and write it, "MC"
        ' updates it, and "A" approves it. Every branch returns status plus screen XML, and the
        ' connection is closed in Finally whatever the outcome.
        Try
            Dim dsDA As New DataSet
            Dim dsret As New DataSet
            Dim dscomm As New DataSet
            Dim dsCmnt As New DataSet
            Dim strCmntRef As String
            strCmntRef = "0"
            ' StrCommitFld is a field, so it is reset here. Otherwise a "0" left by an earlier
            ' failed call would force a rollback of this one.
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' TBLCONTROLDEF row 0 must exist with HDU_PK_ID. Otherwise this line throws before any
            ' connection is opened.
            strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
            strScrMnVal = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DAID"), String)
            strTblName = dsRtn.Tables(0).TableName
            Dim strCurDAId As String = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DAID"), String)
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            ' The queue calls below take their menu key from the screen ID event, not from
            ' evMnuId.
            _ParentMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
            strdisplayFlds = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DAID"), String)
            strLogDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Builds the queue key from DAID and DAFactor joined by "|". For example, DAID "7" and
            ' DAFactor "12.5" give "7|12.5". This replaces the plain DAID assigned a few lines
            ' earlier.
            strScrMnVal = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DAID") + "|" + dsRtn.Tables("TBLCONTROL").Rows(0)("DAFactor"), String)
            strUID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Overrides the branch ID loaded by FnAssgnEvToStr, so every queue lookup and insert
            ' here uses branch "1".
            StrOprBrId = "1"
            If (strOPRTN = "NC" Or strOPRTN = "GC") Then
                ' The queue insert and the DAL write share one ReadCommitted transaction, so a
                ' failure in either one rolls back both.
                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' The queue stores the first parse (ds), while the DAL call below gets dsRtn. Both
                ' come from the same request XML.
                strXml = objTDll.FnDSToXML(ds)
                ' With an empty screen ID the queue is skipped. StrCommitFld then stays "-1", and
                ' only the DAL result decides commit or rollback.
                If _ParentMnuId <> "" Then
                    ' A new queue entry is inserted only when the fetch returns "0". Any other
                    ' fetch result inserts nothing and leaves StrCommitFld unchanged.
                    Ret = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId)
                    If Ret(0) = "0" Then
                        Ret = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOprBrId, strdisplayFlds, strUID, strLogDt, strXml)
                        ' A failed insert marks the whole save for rollback even if the DAL write
                        ' succeeds.
                        If Ret(0) <> "-1" Then StrCommitFld = "0"
                    End If
                End If

                strXml = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FnGetDA(strUnqID, strCurDAId, strXml)
                ' A "-1" from the DAL and the queue commits and returns "-1"; anything else rolls
                ' back and returns "0". Both outcomes append the same P006 message.
                If strLclRet(0) = "-1" And StrCommitFld = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "MC" Then
                ' Updates the existing DA row from dsRtn. Success appends resource P001, and
                ' failure appends P006 under code P020 and rolls back.
                Dim strxml1 As String = objTDll.FnDSToXML(dsRtn)
                strLclRet = objdal.FuncUpdDA(strUnqID, strCurDAId, strxml1)
                If strLclRet(0) = "-1" Then
                    StrRet(0) = "-1"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                    objtxn.FuncCommitTransaction(strUnqID)
                Else
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            ElseIf strOPRTN = "A" Then
                Dim strAfterAppXML As String
                Dim strAppId As String
                ' The approval ID is read from ds while the primary key comes from dsRtn. Both
                ' were parsed from the same request.
                strAppId = CType(ds.Tables("TBLCONTROL").Rows(0)("DAID"), String)
                strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)

                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                ' CType to Integer throws when HDU_PK_ID is not numeric, before any approval work.
                ' Deleting the pending record inside the transaction means a failed ApproveDA
                ' rolls the deletion back too.
                objdal.FnDelAuthRec(strUnqID, CType(strPKID, Integer))
                strAfterAppXML = objTDll.FnDSToXML(dsRtn)

                strLclRet = objdal.ApproveDA(strUnqID, strAppId)
                ' A failed approval returns at once with status "0" and message E001. The shared
                ' tail below is then never reached.
                If strLclRet(0) <> "-1" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                    StrRet(0) = "0"
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                End If
                objtxn.FuncCommitTransaction(strUnqID)
                ' A successful approval falls through to the shared tail, which returns "-1".
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P003", "PROCESS", objTDll.FNReadResource("P003", strlang, "MSG"), "")
            End If
            ' An approved operation A, and any operation other than NC, GC and MC, ends here with "-1".
            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            ' A rollback here happens only when strtxnflag holds "Y". The keyed connection is
            ' closed on every exit, including a rethrown exception.
            If strtxnflag = "Y" Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Checks dependent records for the share account of the customer in ds against the business
    ''' date. Results reach the caller through the ByRef strLclRet: slot 0 becomes "0" when any
    ''' error rows come back, and slot 1 gets the joined messages.
    ''' </summary>
    Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
        Try
            Dim strBOdt As String
            Dim ErrDs As DataSet
            Dim intCount As Integer
            Dim inti As Integer
            Dim strAcctID As String
            Dim RetVal(2) As String
            Dim strDRval As String
            strBOdt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
            ' Branch, product and account come from row 0 of CUS_tCusMst and CUS_tShrAcctMst, so
            ' both tables need at least one row.
            StrBrId = CStr(ds.Tables("CUS_tCusMst").Rows(0)("BrID"))
            strPrdId = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"))
            strAcctID = CStr(ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID"))

            RetVal = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strBOdt)

            ' A failure message already in strLclRet is taken as the starting message text, so new
            ' errors are appended after it, not in place of it.
            If strLclRet(0) = "0" Then
                strerrmsg = strLclRet(1)
            End If
            ErrDs = New DataSet
            If RetVal(0) = "0" Then
                ' Each returned row carries ERRORNO, used as the resource key and the message
                ' code, and VALUE, inserted into that resource text. Three rows give three
                ' appended messages.
                ErrDs = objTDll.FnXMLToDS(RetVal(1), "")
                intCount = ErrDs.Tables(0).Rows.Count - 1
                For inti = 0 To intCount
                    strLclRet(0) = RetVal(0)
                    strerrmsg1 = objTDll.FNReadResource(ErrDs.Tables(0).Rows(inti)("ERRORNO"), strlang, "MSG")
                    strDRval = clsXMLMessage.FnAssgnMsgParam(CType(ErrDs.Tables(0).Rows(inti)("VALUE"), String), strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CType(ErrDs.Tables(0).Rows(inti)("ERRORNO"), String), "ERROR", strDRval, "")
                    strLclRet(1) = strerrmsg
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads screen data by operation. "M"/"V" read the saved DA, "N" assigns a new DA number, and
    ''' "U" restores a record from the authorisation queue. Other tags only reply with dsRtn. The
    ''' connection is always closed in Finally.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' DaId, DaFactor and daDt must all be columns of TBLCONTROL row 0. A missing column
            ' throws before the connection is opened.
            StrDaId = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DaId"), String)
            StrDaFactor = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DaFactor"), String)
            StrdaDt = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("daDt"), String)
            strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
            strScrMnVal = CType(dsRtn.Tables("TBLCONTROL").Rows(0)("DaId"), String)
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If strOPRTN = "M" Or strOPRTN = "V" Then
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                ' Reads the saved DA by its ID. A "-1" result carries XML whose first row supplies
                ' the stored date and factor.
                strLclRet = objdal.FnPAY_sSelDAID(strUnqID, StrDaId)
                If strLclRet(0) = "-1" Then
                    Dim dsPfLedgRslt As DataSet
                    Dim dsCashLedgRslt As DataSet
                    Dim dsretCLAC As DataSet
                    dsPfLedgRslt = New DataSet
                    dsCashLedgRslt = New DataSet
                    dsretCLAC = New DataSet
                    dsretCLAC = objTDll.FnXMLToDS(strLclRet(1), "")

                    Dim RowVAlues As DataRow
                    ' The stored values go into ds, not dsRtn, because this branch builds its
                    ' reply from ds.
                    RowVAlues = ds.Tables("TBLControl").Rows(0)
                    RowVAlues("DAdt") = dsretCLAC.Tables(0).Rows(0)("DAdt")
                    RowVAlues("DAfactor") = dsretCLAC.Tables(0).Rows(0)("DAfactor")


                End If
                Dim dsCusRsltCUS As New DataSet


                ' Only "0" counts as not found: it adds V017 and returns status "1". Every other
                ' result, whatever its value, is returned as "-1" with the data in ds.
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
                objBL.ScrXmlSchema = _ScrXmlSchema
                objBL.ScrXmlCaption = _ScrXmlCaption
                StrRet(0) = "-1"
                ' A new record gets the next sequence value for purpose "DaID" before the screen
                ' is returned. No row is written here.
                dsRtn.Tables("TBLCONTROL").Rows(0)("DaID") = FnGetAutoNum(strUnqID, "DaID")
            ElseIf strOPRTN = "G" Then
            ElseIf strOPRTN = "U" Then
                Dim dsAuth As DataSet
                Dim dsCusRsltUA As New DataSet

                ' Looks up the queued record by the primary key in the request, then rebuilds ds
                ' from the XML saved with it.
                strKeyID = CType(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
                strRtn = objUnAuth.FnGETUnAuth(strUnqID, strKeyID)
                If strRtn(0) = "-1" Then
                    dsAuth = objTDll.FnXMLToDS(strRtn(1), "")
                    ds = New DataSet

                    ' The first cell of the first row holds the complete screen XML stored when
                    ' the record was queued, and ds is replaced by its parse.
                    ds = objTDll.FnXMLToDS(CType(dsAuth.Tables(0).Rows(0).Item(0), String), "")
                    ' The key is written back so the reply points to the queue entry just read.
                    ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strKeyID
                    With ds.Tables("TBLCONTROL").Rows(0)
                        ' Copies the DA fields from the first table of the restored data into
                        ' TBLCONTROL. This relies on that table holding DDAID, DAID, DAFactor and
                        ' DADt.
                        .Item("DDAID") = ds.Tables(0).Rows(0)("DDAID")
                        .Item("DAID") = ds.Tables(0).Rows(0)("DAID")
                        .Item("DAFactor") = ds.Tables(0).Rows(0)("DAFactor")
                        .Item("DADt") = ds.Tables(0).Rows(0)("DADt")
                    End With
                    With ds.Tables("TBLCONTROLDEF").Rows(0)
                        .Item("HDU_PK_ID") = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    End With
                End If
                ' Queue results other than "-1" give V017 with status "1". A found record returns
                ' "-1" with the restored data.
                If strRtn(0) <> "-1" Then
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "VALIDATION", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                    strLclRet(0) = "1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                Else
                    strLclRet(0) = "-1"
                    strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Return strLclRet
                End If
            ElseIf strOPRTN = "H" Then

            End If
            ' Reached only by "N", "G", "H" and unlisted tags. The "M"/"V" and "U" branches have
            ' already returned. The task name is set before serialisation so it travels in the
            ' reply.
            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return StrRet
        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        ' Set once the transaction begins and cleared after commit or rollback. Finally uses it to
        ' roll back only a transaction still open after an exception.
        Dim blnTxnOpen As Boolean
        Dim dsErr As New DataSet
        Dim strMsg As String
        Dim strRetArr(2) As String
        Dim RetValArr1(2) As String
        RetValArr1(0) = "-1"
        strRetArr(0) = "-1"
        Dim strDRval As String
        Dim strAcctno As String
        Try
            strAcctno = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            ' Branch and customer are read from row 0 of whichever table comes first in the parsed
            ' request.
            StrBrId = CType(ds.Tables(0).Rows(0)("BrId"), String)
            strCusId = CType(ds.Tables(0).Rows(0)("CusID"), String)
            strPKID = CType(ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID"), String)
            ' The queue key is "BrId|CusID". For example, branch "1" and customer "C9" give
            ' "1|C9". It is also written into TBLCONTROL with the menu ID.
            strScrMnVal = CType(ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID"), String)
            strTblName = ds.Tables(0).TableName
            ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
            ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
            StrDispFld = CType(ds.Tables("CUS_tCusMst").Rows(0)("MemLName"), String)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
            strXml = objTDll.FnDSToXML(ds)
            objtxn.FuncCreateConnection(strUnqID, strconn)
            objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
            blnTxnOpen = True
            ' When this check returns "-1", dependent records are checked before deleting. Any
            ' other value goes straight to the queue and master deletion.
            strAcctno = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
            If strAcctno = "-1" Then
                ' Any result other than "-1" means dependent records exist. Each returned row
                ' becomes a VALIDATION message, and the delete is rolled back.
                strRetArr = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                If strRetArr(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If (strRetArr(0) <> "-1") Then
                    dsErr = objTDll.FnXMLToDS(strRetArr(1), "")
                    For IntVald = 0 To dsErr.Tables(0).Rows.Count - 1
                        strMsg = objTDll.FNReadResource(dsErr.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                        strDRval = clsXMLMessage.FnAssgnMsgParam(CType(dsErr.Tables(0).Rows(IntVald)("VALUE"), String), strMsg)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CType(dsErr.Tables(0).Rows(IntVald)("ERRORNO"), String), "VALIDATION", strDRval, "")
                        strRetArr(0) = "0"
                        strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Next
                Else
                    ' Queue entries for this customer are removed before the master row, in the
                    ' same transaction. A failure at either step stops the chain and sets
                    ' StrCommitFld to "0".
                    strRetArr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If strRetArr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If (strRetArr(0) = "-1") Then
                        strRetArr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If strRetArr(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If (strRetArr(0) = "-1") Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strRetArr(0) = "-1"
                            strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = strRetArr(1)
                            strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        ' A queue-deletion failure is reported as E001 with status "1". The master
                        ' row is not touched.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strRetArr(0) = "1"
                        strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
            Else
                strRetArr = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                If strRetArr(0) <> "-1" Then
                    StrCommitFld = "0"
                End If
                If (strRetArr(0) = "-1") Then
                    strRetArr = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                    If strRetArr(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If (strRetArr(0) = "-1") Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                        strRetArr(0) = "-1"
                        strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    Else
                        strerrmsg = strRetArr(1)
                        strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                Else
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    strRetArr(0) = "1"
                    strRetArr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                End If
            End If
            ' The status returned depends only on StrCommitFld. For example, a failed queue
            ' deletion sets strRetArr(0) to "1" and StrCommitFld to "0", so the caller gets "0"
            ' and the rollback. Only the XML from strRetArr is passed on.
            If (StrCommitFld = "-1") Then
                objtxn.FuncCommitTransaction(strUnqID)
                blnTxnOpen = False
                RetValArr1(0) = "-1"
            Else
                objtxn.FuncRollbackTransaction(strUnqID)
                blnTxnOpen = False
                RetValArr1(0) = "0"
            End If
            RetValArr1(1) = strRetArr(1)
            Return RetValArr1
        Catch
            Throw
        Finally
            If blnTxnOpen = True Then
                objtxn.FuncRollbackTransaction(strUnqID)
            End If
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Fetches list items for the given purpose through the shared list component, under the keyed
    ''' connection, and returns them as XML.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        'Retrieve List Item
        'the strPurpose suggest the necessary values to be queried in the Database for designated Purpose
        'the resultant data is returned as an XML string
        Try

            Dim strLstXml As String
            Dim colPram As New Collection
            Dim colPVal As New Collection
            Dim dsStats As New DataSet
            FnAssgnEvToStr(strxml, ColnEntVar, ds)

            objtxn.FuncCreateConnection(strUnqID, strconn)
            If strPurpose = "LCharge" Then 'Account Product ID
                ' For "LCharge" the product ID becomes "Manual" when the share-account table has
                ' no rows or a null PrdID. If the column is missing, strPrdId keeps the value left
                ' by an earlier call.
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
                colPram.Add("@P_PrdID") : colPVal.Add(strPrdId)
            End If

            ' The list component is initialised before each query.
            ObjWELNONO.FuncInitComp()
            DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colPVal, colPram)

            strLstXml = objTDll.FnDSToXML(DsObj)

            'Assign Return Value

            Return strLstXml

        Catch ex As Exception
            Throw
        Finally
            'Disconnect the database connection here through your DAL object.
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

#Region "UI Events"
    ''' <summary>
    ''' Handles UI events for the constitution code, customer type and product controls. It updates
    ''' dsRtn and the control-state table, then returns status and XML in strLclRet.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False) As Object


        Try
            Dim strRetVal(2) As String
            Dim DsSel As New DataSet
            Dim strcheckvalue As String
            Dim strConstypevalue As String
            Dim strmSGname As String
            Dim strMessage As String
            'here you update the DS with the values in xml return by the function of base form
            '*purpose : it can be used for updating th xml based on cotrolname and eventname
            strLclRet(0) = "-1"
            FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Row 0 of CUS_tCusMst and CUS_tShrAcctMst must exist for every event, even those that
            ' do not use these values.
            StrBrId = CType(dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID"), String)
            strPrdId = CType(dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"), String)
            strCusId = CType(dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID"), String)
            Dim CtlTem As Object
            CtlTem = CType(dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode"), Object)
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            If CtlTem <> "" And ctrlname = "TXTConstCode" Then
                strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, CtlTem)
                ' An empty lookup result is treated as an unknown code and sends execution to the
                ' V002 branch below.
                If strLclRet(1) = "" Then strLclRet(0) = "0"
                If strLclRet(0) = "-1" Then
                    DsSel = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' "Individual" maps to "I", and any other constitution type maps to "O".
                    ' Fntask uses this value to show or hide the personal-detail controls.
                    If DsSel.Tables(0).Rows(0)("ConstType") = "Individual" Then
                        strConstypevalue = "I"
                    Else
                        strConstypevalue = "O"
                    End If
                    ' Kept in a hidden control so a later product event can work out the
                    ' constitution without another lookup.
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = DsSel.Tables(0).Rows(0)("ConstType")
                    ' FntaskMember must run before Fntask. It removes and recreates TBLOMTASK, so
                    ' calling it second would discard the rows Fntask appends.
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        'Call member task stable
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If

                    Fntask(dsRtn, "", strConstypevalue)
                Else
                    StrtblNm = "CUS_tCusMst"
                    StrFldNm = "ConstCode"

                    ' The V002 message takes the screen caption of the failing field as its
                    ' parameter, read from the caption XML set through ScrXmlCaption.
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)

                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmSGname = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmSGname, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If
            If ctrlname = "CBOCustomerType" Then
                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                    'here call member customer type
                    FntaskMember(dsRtn, "Mem")
                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                    FntaskMember(dsRtn, "NonMem")
                End If
                ' A customer-type change always lays out the personal-detail controls as for an
                ' individual, whatever the constitution code.
                Fntask(dsRtn, "", "I")

            End If
            If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                If strLclRet(0) = "-1" Then
                    Dim dssphm As New DataSet
                    ' Loads the share member type for the product. Its HasRepatriate value is
                    ' written into WhetherRepatriate before FntaskMember runs, because
                    ' FntaskMember reads that field to decide whether the landing and constituent
                    ' controls are shown.
                    dssphm = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, CType(dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID"), String)), "")
                    If (dssphm.Tables.Count > 0) Then
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dssphm.Tables(0).Rows(0)("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dssphm.Tables(0).Rows(0)("PrdShrtDesc")
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strConstypevalue = "I"
                        Else
                            strConstypevalue = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            'Call member task stable
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, "", strConstypevalue)
                    End If
                    ' The product's charges are fetched and written into the single
                    ' CUS_tAcctCharges row, whose ChargeId is cleared first.
                    strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)

                    If (strChargeID(0) = -1) Then
                        dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                        dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                        For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1

                            ' Charge IDs are joined with "|" with no trailing separator and
                            ' replace whatever ChargeId already holds. Example: rows C1, C2,
                            ' C3 give "C1|C2|C3".
                            If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                            Else
                                dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                            End If

                        Next
                    End If
                    ' A valid product returns "-1" whether or not any charges were found.
                    strLclRet(0) = "-1"
                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"

                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)

                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                    strmSGname = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strmSGname, "")
                    strLclRet(1) = strerrmsg
                    strLclRet(0) = "0"
                End If
            End If

            ' Slot 1 is always replaced by the full screen XML. On the failure paths the V002
            ' message still reaches the UI through strerrmsg.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Return strLclRet


        Catch
            Throw
        Finally
            objtxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Appends control-state rows to TBLOMTASK for the personal and dependent-detail controls of
    ''' the passed DataSet, changing it in place. It depends on TBLOMTASK already existing with its
    ''' columns, which the callers in this class ensure by calling FntaskMember first.
    ''' </summary>
    Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
        Dim sBOdt As String
        Dim aa As Boolean
        Try
            aa = False
            ' "U" and "H" are both laid out as read-only.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            ' "AM" also adds read-only rows for the constitution code and product controls. It
            ' then follows the editable layout below, giving 19 rows instead of 17.
            If strmode = "AM" Then

                FnTaskGroup(ds, "TXTConstCode", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

                FnTaskGroup(ds, "TXTPrdID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

            End If
            If strmode <> "ReadOnly" Then
                ' Editable layout: individuals get the 17 controls enabled and visible. Other
                ' constitutions get them disabled, hidden and with their rows hidden.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                Else
                    FnTaskGroup(ds, "CBOEducation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                End If
            Else
                ' Read-only layout: individuals see the same 17 controls visible but disabled and
                ' read-only. Other constitutions have them hidden.
                If strCons = "I" Then
                    FnTaskGroup(ds, "CBOEducation", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

                Else
                    FnTaskGroup(ds, "CBOEducation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOOccupation", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOProffession", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOEmployedIn", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOGrade", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTEmployersName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOHeadofthefamily", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOMaritalStatus", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOSurType", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTMemFatHusLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOTitle", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTDepndLName", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBODepndReln", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TTDDepndDOB_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "DivGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "btnAddToGRDDetail", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)


                End If
            End If
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds TBLOMTASK from scratch and adds rows for the member, account and repatriation
    ''' controls according to the customer type and mode. An empty or unknown customer type leaves
    ''' only the blank first row.
    ''' </summary>
    Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
        Dim aa As Boolean
        Try
            aa = False
            ' DataTableCollection.Remove throws when no TBLOMTASK table is present, so the
            ' incoming DataSet must already contain one.
            ds.Tables.Remove("TBLOMTASK")
            ds.Tables.Add("TBLOMTASK")
            'Add a new data row in Tasktable 
            Dim drTask As DataRow = ds.Tables("TBLOMTASK").NewRow

            ' This blank row stays first. FnTaskGroup with IsNewDataRow appends after the last
            ' row, so after this line the first control goes to index 1.
            ds.Tables("TBLOMTASK").Rows.Add(drTask)
            'Add columns to data table (Ctlid,Enable,Visible,ReadOnly,RowHide,ClearCtl)
            With ds.Tables("TBLOMTASK").Columns
                .Add("CTLID", Type.GetType("System.String"))
                .Add("ENABLE", Type.GetType("System.String"))
                .Add("VISIBLE", Type.GetType("System.String"))
                .Add("READONLY", Type.GetType("System.String"))
                .Add("ROWHIDE", Type.GetType("System.String"))
                .Add("CLEARCTL", Type.GetType("System.String"))
                .Add("FOCUSTOCTRL", Type.GetType("System.String"))
            End With
            Dim strEventname As String = ""


            If strCusType = "Mem" Then
                strEventname = "ShowMemDet"
            ElseIf strCusType = "NonMem" Then
                strEventname = "HideMemDet"
            Else
                strEventname = ""
            End If


            ' "U" and "H" both map to read-only, as in Fntask.
            If strmode = "U" Then
                strmode = "ReadOnly"
            End If
            If strmode = "H" Then
                strmode = "ReadOnly"
            End If
            If strEventname = "ShowMemDet" Then
                If strmode = "ReadOnly" Then
                    ' Read-only member layout: the account controls stay visible but disabled.
                    FnTaskGroup(ds, "TXTAltID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "LBLAcctID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOAcctCyID", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CKLChargeId", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)


                    ' When WhetherRepatriate is "Yes", the six landing and constituent controls
                    ' are shown. Otherwise they are hidden with their rows. Row 0 of
                    ' CUS_tShrAcctMst must exist.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then

                        FnTaskGroup(ds, "TXTPlaceOfLanding", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", yRnEnable:="n", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", yRnEnable:="n", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    End If



                Else
                    FnTaskGroup(ds, "TXTAltID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "TXTPrdID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "LBLAcctID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="y", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

                    FnTaskGroup(ds, "CBOAcctCyID", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    FnTaskGroup(ds, "CKLChargeId", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)

                    If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", yRnEnable:="y", yRnVisible:="y", yRnReadOnly:="n", yRnRowHide:="n", yRnClearCtl:="n", IsNewDataRow:=True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TXTConstituent", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                        FnTaskGroup(ds, "TTFTXTConstituent", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                    End If
                End If


            ElseIf strEventname = "HideMemDet" Then

                ' Non-members have eleven account and repatriation controls hidden along with
                ' their rows, regardless of mode.
                FnTaskGroup(ds, "TXTAltID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPrdID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "LBLAcctID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "CBOWhetherRepatriate", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="y", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTRepatriateCountry", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)

                FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTPlaceOfLanding", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "CBOAcctCyID", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "TXTConstituent", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)
                FnTaskGroup(ds, "CKLChargeId", yRnEnable:="y", yRnVisible:="n", yRnReadOnly:="n", yRnRowHide:="y", yRnClearCtl:="n", IsNewDataRow:=True)


            End If

        Catch
            Throw
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Passed to every FuncGetXMLString call in this class and copied to the business object before
    ''' "M"/"V" and "N" fetches.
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
    ''' Caption XML from which the V002 messages read field names.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal Value As String)
            _ScrXmlCaption = Value
        End Set
    End Property
#Region "Seq No Generation"
    ''' <summary>
    ''' To Generate Sequence No
    ''' </summary>
    ''' <param name="strUnqID"></param>
    ''' <param name="Purpose"></param>
    ''' <param name="strlocation"></param>
    ''' <param name="strPrefx"></param>
    ''' <param name="strSuffx"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String

        ' Returns the next number for a sequence purpose. The first time, the purpose is
        ' initialised with start and step 1, and the value is built with the given prefix and
        ' suffix. Later calls use the location argument instead.
        Try

            Dim StrGetVal As String
            Dim StrNextVal As String
            With objseq
                StrGetVal = .GetCurrentValue(strUnqID, Purpose, "")
                'First time genrn case
                If StrGetVal = "" Then
                    .InitializeSeqProperties(strUnqID, Purpose, CShort(1), CShort(1), "", "", CStr(1), "", "", "", "", 0)
                    StrNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                    ' The sequence object replies in XML, and the number is the Value column of
                    ' the first row.
                    Return objTDll.FnXMLToDS(StrNextVal, "").Tables(0).Rows(0).Item("Value")
                End If
                'Already genrated case
                StrNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                Return objTDll.FnXMLToDS(StrNextVal, "").Tables(0).Rows(0).Item("Value")
            End With
        Catch
            Throw
        End Try
    End Function
#End Region

    ''' <summary>
    ''' set the Status to tasktable for particular component
    ''' </summary>
    ''' <param name="dsTask">Otask dataset</param>
    ''' <param name="CtlID">Controller ID</param>
    ''' <param name="yRnEnable">Enable -'y'/'n'</param>
    ''' <param name="yRnVisible">Visible -'y'/'n'</param>
    ''' <param name="yRnReadOnly">Read only -'y'/'n'</param>
    ''' <param name="yRnRowHide">Row Hide- 'y'/'n'</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String,
                                Optional ByVal yRnEnable As Char = Nothing,
                                Optional ByVal yRnVisible As Char = Nothing,
                                Optional ByVal yRnReadOnly As Char = Nothing,
                                Optional ByVal yRnRowHide As Char = Nothing,
                                Optional ByVal yRnClearCtl As Char = Nothing,
                                Optional ByVal FocusToCtlID As String = Nothing,
                                Optional ByVal IsNewDataRow As Boolean = False)
        ' Writes one control's state into TBLOMTASK. With IsNewDataRow the target index is one
        ' past the last row, so a row is added when needed. Without it the last existing row is
        ' overwritten, which throws on an empty table.
        Try
            Dim intTaskRowIndx As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                intTaskRowIndx = intTaskRowIndx + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intTaskRowIndx Then
                    Dim newrow As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(newrow)

                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("CTLID") = CtlID
            ' An omitted Char argument is Nothing (character zero), which stores "". Callers pass
            ' "y"/"n" strings, which convert to a single Char.
            If Not yRnEnable = Nothing Then dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("ENABLE") = ""
            If Not yRnVisible = Nothing Then dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("VISIBLE") = ""
            If Not yRnReadOnly = Nothing Then dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("READONLY") = ""
            If Not yRnRowHide = Nothing Then dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("ROWHIDE") = ""
            If Not yRnClearCtl = Nothing Then dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("CLEARCTL") = ""
            ' In Visual Basic an empty string also equals Nothing, so both an empty and an omitted
            ' focus target store "".
            If Not FocusToCtlID = Nothing Then dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(intTaskRowIndx)("FOCUSTOCTRL") = ""
        Catch

            Throw
        End Try
    End Function

#Region "Common Functions-ComFun"

    ''' <summary>
    ''' Takes the next value for a purpose and branch, then records it through SetNextValue. If
    ''' SetNextValue reports Changed other than "0", its returned Value is used instead. Without a
    ''' table or a row, the function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
        Try

            Dim strValue As String
            Dim strReturnedValue As String
            Dim dsValue As New DataSet
            Dim dsRes As New DataSet

            With objseq
                dsValue = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                If dsValue.Tables.Count > 0 Then
                    If dsValue.Tables(0).Rows.Count > 0 Then
                        strValue = dsValue.Tables(0).Rows(0)("Value")
                        dsRes = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strValue, strPurpose, "", strBrID), "")
                        If dsRes.Tables(0).Rows(0)("Changed") <> "0" Then
                            strValue = dsRes.Tables(0).Rows(0)("Value")
                        End If
                        Return strValue
                    End If
                End If
            End With
        Catch
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Reads the next value for a purpose without recording it back. No rows yields Nothing, and no
    ''' table at all throws.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String)
        Try

            Dim strValue As String
            Dim strReturnedValue As String
            Dim dsValue As New DataSet
            Dim dsRes As New DataSet

            With objseq
                dsValue = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, ""), "")
                If dsValue.Tables(0).Rows.Count > 0 Then
                    strValue = dsValue.Tables(0).Rows(0)("Value")
                    Return strValue
                End If
            End With
        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Stamps audit and approval columns into the ITEMDET table of an address XML and returns it in
    ''' attribute format. Which columns are set depends on the operation and on whether FnChkApprv
    ''' reports automatic approval for the menu.
    ''' </summary>
    Private Function FnAssignAddsToDS(ByVal Purp As String,
                                      ByVal KeyFldID As String,
                                      ByVal SubID As String,
                                      ByVal strAddsXml As String,
                                      ByVal AccessdDt As String,
                                      ByVal AccessdBy As String,
                                      ByVal Oprtn As String) As String
        Dim dsAdds As New DataSet
        Dim dsAddsInAttrFmt As String
        Try
            Dim dtAdds As New DataTable
            Dim strret() As String = New String(2) {}
            dsAdds = objTDll.FnXMLToDS(strAddsXml, "")

            If Oprtn = "NC" Or Oprtn = "GC" Then
                ' A "0" result means the menu needs no separate approval, so the record is written
                ' as approved by "Auto" at the access time.
                strret = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strret(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' FnAssignToDS skips empty values, so these "" assignments only make sure the
                    ' columns exist and leave any existing contents alone.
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
                ' "MC" only stamps who modified the record and when. No approval or purpose
                ' columns are set.
                FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")
            ElseIf Oprtn = "A" Then
                strret = objuna.FnChkApprv(strUnqID, StrMnuId)
                If strret(0) = "0" Then
                    FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                Else
                    ' Approval sets APPROVE to "Y" in both cases. The approver and date are
                    ' stamped only when approval is automatic.
                    FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                    FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                    FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                End If
                FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")
            End If

            ' Creator and creation time are stamped for every operation, including "MC".
            FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
            FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")
            dsAddsInAttrFmt = objTDll.FnXMLInAttrFrmt(dsAdds)
            Return dsAddsInAttrFmt
        Catch
            Throw
        End Try

    End Function
    'Assign items to the dataset
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
        ' Adds a string column when missing, then writes ItmVal into every row of the table. An
        ' empty ItmVal is never written, so a new column stays DBNull and an existing one keeps
        ' its values. For example, ("APPROVE", "") on a new column leaves every row DBNull.
        Try
            Dim intInd As Integer

            If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                For intInd = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(intInd)(ItmName) = ItmVal.ToString
                Next
            Else
                ' An existing column, like a new one, gets the value in every row.
                For intInd = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                    If Not ItmVal = "" Then DSet.Tables(TblNumber).Rows(intInd)(ItmName) = ItmVal.ToString
                Next
            End If
        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Always adds a new string column and sets it only in row 0. DataColumnCollection.Add throws
    ''' when the column already exists, and the assignment throws when the table has no rows.
    ''' </summary>
    Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Same effect as FnAssignToDS: the column is added only when no column has exactly this name,
    ''' and then every row receives a non-empty value.
    ''' </summary>
    Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
        Dim blnItmExists As Boolean = False
        Try
            Dim intInd As Integer
            For intInd = 0 To DSet.Tables(StrTblNum).Columns.Count - 1


                If DSet.Tables(StrTblNum).Columns(intInd).ColumnName = strItmName Then
                    blnItmExists = True
                    Exit For
                End If
            Next

            If Not blnItmExists Then DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))

            ' An empty value leaves every row unchanged, both for a new column and for an existing
            ' one.
            For intInd = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                If Not strItmVal = "" Then DSet.Tables(StrTblNum).Rows(intInd)(strItmName) = strItmVal.ToString
            Next
        Catch
            Throw
        Finally

        End Try
    End Function

#End Region

End Class
End Namespace
