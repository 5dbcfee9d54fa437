Imports WELNONO.DAL_CustInfo
Imports WELNONO.BL_CustInfo
Imports System
Imports System.Xml
Imports System.Data
Imports System.Data.SqlClient
Imports System.Double
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO

Namespace OM_CustInfo
''' <summary>
''' Serves the customer preferred-investments screen. Each public entry point parses the incoming
''' screen XML into shared fields, opens a connection keyed by strUnqID and branches on the
''' operation tag. It returns a string array with the status in element 0 and the rebuilt screen XML
''' in element 1. State is kept in class fields shared between calls, so each entry point refreshes
''' it through FnAssgnEvToStr before reading any of it; FnInitPage does not, and reads its event
''' values directly.
''' </summary>
Public Class OM_PrefInv
    ''' <summary>
    ''' A VB array declared with (2) has three slots, 0 to 2. The code uses slot 0 for a status code
    ''' and slot 1 for XML or a message. Both arrays are often replaced wholesale by arrays returned
    ''' from the data and queue objects.
    ''' </summary>
    Dim StrRet(2), StrLclRet(2) As String
    ''' <summary>
    ''' strOPRTN comes from evOprtnTag and selects the branch in every entry point. strScrMVal is
    ''' the record key "BrID|CusId" passed to the draft and unauthorized-queue calls.
    ''' </summary>
    Dim strXML, strScrID, strUsrID, strOPRTN, strMnuID, StringXml, strScrMVal, strTblName As String
    ''' <summary>
    ''' strUnqID is built in FnAssgnEvToStr and names the connection and transaction in every
    ''' objDATxn call, so create, begin, commit, rollback and close must all use the same value.
    ''' strPkid is read from TBLCONTROLDEF.HDU_PK_ID.
    ''' </summary>
    Dim strConn, strUnqID, strPkid, strDtTime, strscreenxml As String
    ''' <summary>
    ''' Filled by FuncGetXMLString and passed back to FuncSetXMLString, so the event values travel
    ''' into the returned XML. FnChngEntColValues and FnReturnRecStatusEnt edit it in place between
    ''' those two calls.
    ''' </summary>
    Dim ColnEntVar() As Collection
    ''' <summary>
    ''' Set through the ScrXmlSchema property. Used when the XML is parsed and copied into objbl and
    ''' objdal before validation or writes.
    ''' </summary>
    Dim _ScrXmlSchema As String
    Dim _ScrXmlCaption As String
    ''' <summary>
    ''' Starts as an empty ERRMSG element that FuncAppendMessage adds coded messages to. Some
    ''' branches replace it outright with a message returned by validation or the data layer. No
    ''' entry point resets it to the empty element.
    ''' </summary>
    Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' dsobj holds the parse from FnAssgnEvToStr and is the source for the submitted grid XML and
    ''' for the V and H validation input. ds is filled by FnRtnListItem. dsun is the shared holder
    ''' for nested XML; several branches shadow it with a local of the same name.
    ''' </summary>
    Dim dsobj As New DataSet, ds As New DataSet, dssel As New DataSet, dsun As New DataSet
    ''' <summary>
    ''' True from FuncBeginTransaction until commit or rollback. The Finally blocks of FnSetToDB and
    ''' FnDeleteFrmDB roll back when it is still true, for example after an exception between begin
    ''' and commit.
    ''' </summary>
    Dim TxnFlag As Boolean
    ''' <summary>
    ''' StrBrid and StrCusId are read from row 0 of CUS_tCusMst and CUS_tMemPrefInvestments. They
    ''' key the description, status, data and delete lookups.
    ''' </summary>
    Dim StrBrid As String, StrCusId As String, strLang, strbusnsdt As String
    ''' <summary>
    ''' When _ParentMnuId is non-empty, FnSetToDB also queues _ParentXML under the parent menu id.
    ''' StrOprBrId is the operating branch from evBrId, written into TBLCONTROL.OprBrID and passed
    ''' to every queue call.
    ''' </summary>
    Dim _ParentMnuId, _ParentScrId, _ParentXML, StrOprBrId As String

#Region "Class Object"
    ''' <summary>
    ''' The DCusId value, passed as the display field when drafts and unauthorized entries are
    ''' stored.
    ''' </summary>
    Dim StrDispFld As String
    ''' <summary>
    ''' Holds the SendToEdit, LstModBy and LstModDt columns of FnFetchRecStatus, copied into
    ''' evRecModifiedStatus, evModifiedBy and evModifiedDate.
    ''' </summary>
    Dim dsStat As New DataSet
    Dim StrRetLcl(2), Ret(2) As String
    ''' <summary>
    ''' Holds the FnGetDescFld result. Its BrName and CustomerName columns are renamed to DBrId and
    ''' DCusId before being copied into dsRtn.
    ''' </summary>
    Dim dsDesc As New DataSet
    ''' <summary>
    ''' "-1" means commit. Any step that returns something other than "-1" sets it to "0", and
    ''' nothing sets it back within the same operation, so one failed step rolls back every write in
    ''' that transaction.
    ''' </summary>
    Dim StrCommitFld As String
    ''' <summary>
    ''' The dataset each entry point rebuilds and serializes into element 1 of the result. Several
    ''' branches replace it with a dataset parsed from stored XML.
    ''' </summary>
    Dim dsRtn As New DataSet
    Dim StrEdit As String
    Dim objTheDll As New TTDeveloper.StrManip
    Dim objDraft As New TTDraft.DAL_Draft
    Dim objXMLMsg As New TTXMLMessage.clsXMLMessage
    Dim objSeqGen As New TTSeqCreator.DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized.TTUnAuthorized
    Dim objdal As New DAL_CustInfo.DAL_PrefInv
    Dim objBSGen As New WELNONOGen.clsWELNONOGEN
    Dim objBConfg As New CBS_Config.CBS_Config
    Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objbl As New BL_CustInfo.BL_PrefInv
    Dim objadd As New DAL_Address
    Dim objsys As New WELNONO.DAL_WELNONO.clsWELNONO
#End Region


    ''' <summary>
    ''' Loads data for the screen according to the operation tag: N/M validate and look for a
    ''' pending unauthorized copy or live data, G loads a draft, U loads an unauthorized entry, V
    ''' views live data and H loads history. Every branch ends by serializing dsRtn with StrErrMsg
    ''' into element 1. The connection is closed in Finally even when an exception is rethrown.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim Fldwhere As String
        Try
            ' Must run before anything else here: it sets strOPRTN, strUnqID, strConn, strLang and
            ' the menu and user ids that the rest of the method reads.
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            ' These reads use Rows(0), so the input XML needs at least one row in
            ' CUS_tMemPrefInvestments, CUS_tCusMst and TBLCONTROLDEF. Otherwise an exception is
            ' thrown and rethrown to the caller.
            strTblName = dsRtn.Tables("CUS_tMemPrefInvestments").TableName
            StrDispFld = dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId")
            StrBrid = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            StrCusId = dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("CusId")
            ' For example, BrID "01" and CusId "C5" give "01|C5". This is the key the unauthorized
            ' queue and drafts are stored under.
            strScrMVal = StrBrid + "|" + StrCusId
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' Overwrites whatever OprBrID the screen sent with the operating branch from the event
            ' data.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId
            ' Re-serializes so the XML handed to FnRecValdtn carries the replaced OprBrID.
            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                Case "N", "M"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The result is split three ways: "-1" only adds descriptions; "1" checks the
                    ' unauthorized queue and then live data; anything else returns the validation
                    ' message as the error.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        ' This description block appears four times in this method. A change to
                        ' column names must be made in each copy.
                        Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                        If Ret(0) = "-1" Then
                            dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                            dsDesc.Tables(0).TableName = "CUS_tMemPrefInvestments"
                            dsDesc.Tables("CUS_tMemPrefInvestments").Columns("BrName").ColumnName = "DBrId"
                            dsDesc.Tables("CUS_tMemPrefInvestments").Columns("CustomerName").ColumnName = "DCusId"
                            ' The column is added when absent because assigning Item on a missing
                            ' column throws. Only row 0 of each table is filled.
                            If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                            End If
                            If Not dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Contains("DCusId") Then
                                dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Add("DCusId")
                            End If
                            dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DBrId")
                            dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId")
                        End If
                        StrRet(0) = "-1"
                    ElseIf StrLclRet(0) = "1" Then
                        ' The returned array becomes StrRet itself. On the "6" and other non-"0"
                        ' paths its element 0 is the status returned to the caller.
                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                        ' "6" keeps the submitted data, adds descriptions and appends message
                        ' P009.
                        If StrRet(0) = "6" Then
                            Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                            If Ret(0) = "-1" Then
                                dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tMemPrefInvestments"
                                dsDesc.Tables("CUS_tMemPrefInvestments").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tMemPrefInvestments").Columns("CustomerName").ColumnName = "DCusId"
                                If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                End If
                                If Not dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Contains("DCusId") Then
                                    dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Add("DCusId")
                                End If
                                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DBrId")
                                dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId")
                            End If
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", strLang, "MSG"))
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                        ElseIf StrRet(0) <> "0" Then
                            dsun = objTheDll.FnXMLToDS(StrRet(1))
                            dsRtn = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                            If dsRtn.Tables(0).Rows.Count > 0 Then
                                ' Called without the trailing "Y" argument, unlike the live-data
                                ' path.
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId)
                                ' Only modification (M) overlays the edit status, last modifier
                                ' and last modified date from FnFetchRecStatus.
                                If strOPRTN = "M" Then
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                    If StrRetLcl(0) = "-1" Then
                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If
                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tMemPrefInvestments"
                                    dsDesc.Tables("CUS_tMemPrefInvestments").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tMemPrefInvestments").Columns("CustomerName").ColumnName = "DCusId"
                                    If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                    End If
                                    If Not dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Add("DCusId")
                                    End If
                                    dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DBrId")
                                    dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId")
                                End If
                            End If
                        Else
                            ' "0" means nothing is queued, so the live rows come from Fngetdata.
                            ' They are renamed ITEMDET and stored in attribute format in
                            ' TBLCONTROL.Address_GrdXml, the grid column of the screen.
                            Dim Str() As String
                            Str = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)
                            If Str(0) = "-1" Then
                                dssel = objTheDll.FnXMLToDS(Str(1))
                                dssel.Tables(0).TableName = "ITEMDET"
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y")
                                If strOPRTN = "M" Then
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                    If StrRetLcl(0) = "-1" Then
                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                                    End If
                                End If
                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tMemPrefInvestments"
                                    dsDesc.Tables("CUS_tMemPrefInvestments").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tMemPrefInvestments").Columns("CustomerName").ColumnName = "DCusId"
                                    If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                    End If
                                    If Not dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tMemPrefInvestments").Columns.Add("DCusId")
                                    End If
                                    dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DBrId")
                                    dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId")
                                End If
                                StrRet(0) = "-1"
                            Else
                                ' No live data either: status "0" with message V017.
                                StrRet(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                            End If
                        End If
                    Else
                        StrRet(0) = "0"
                        ' The validation message replaces everything already in StrErrMsg.
                        StrErrMsg = StrLclRet(1)
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    End If

                ' G reloads a saved draft by its HDU_PK_ID. An empty key returns "-1" with dsRtn
                ' as parsed from the input.
                Case "G"
                    Dim dsun As New DataSet
                    Dim StrGet() As String
                    strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    If strPkid <> "" Then

                        StrGet = objDraft.FnGetDraft(strUnqID, strPkid)
                        If StrGet(0) = "-1" Then
                            dsun = objTheDll.FnXMLToDS(StrGet(1))
                            ' The draft row's first cell holds the saved screen XML, which becomes
                            ' dsRtn.
                            dsRtn = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                            ' Writes the key back so the returned screen carries the HDU_PK_ID it
                            ' was loaded with.
                            dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPkid
                            ' The integer -1 is converted implicitly to the string "-1" when
                            ' stored in the String array.
                            StrRet(0) = -1
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        End If
                    Else

                        StrRet(0) = -1
                    End If

                Case "U"
                    ' A key of "-1" is answered with V017 and status "0" without querying the
                    ' queue.
                    If strPkid = "-1" Then
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                    Else
                        Dim dsun As New DataSet
                        Dim StrUnAuth() As String
                        ' Loads the queued copy by key. The stored screen XML in its first cell
                        ' replaces dsRtn, then the record status and modification fields are
                        ' refreshed.
                        StrUnAuth = objuna.FnGETUnAuth(strUnqID, strPkid)
                        If StrUnAuth(0) = "-1" Then
                            dsun = objTheDll.FnXMLToDS(StrUnAuth(1))
                            dsRtn = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId)
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                            StrRet(0) = "0"
                        End If
                    End If

                ' V applies validation to the raw dsobj XML and proceeds only when the result is
                ' not "-1", the opposite test from the N/M branch.
                Case "V"
                    Dim dsun As New DataSet
                    Dim StrTb As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        StrRet(0) = "0"
                    Else
                        Dim Str() As String
                        Str = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)
                        If Str(0) = "-1" Then
                            dsun = objTheDll.FnXMLToDS(Str(1))
                            dsun.Tables(0).TableName = "ITEMDET"
                            ' Same ITEMDET conversion into Address_GrdXml as the fetch path of
                            ' N/M.
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsun)
                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y")
                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                            If StrRetLcl(0) = "-1" Then
                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))
                            End If
                            StrRet(0) = "-1"
                        Else
                            ' When Fngetdata fails, message P019 is appended and the status is
                            ' still set to "-1".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"))
                            StrRet(0) = "-1"
                        End If
                    End If
                ' H proceeds only when validation returns "1". Unlike the other data calls,
                ' FnGetHist is tested against "1" for success.
                Case "H"
                    Dim dsun As New DataSet, StrTb As New DataTable
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                    If StrLclRet(0) <> "1" Then
                        StrRet(0) = "0"
                        StrErrMsg = StrLclRet(1)
                    Else
                        Dim Str() As String
                        ' History is looked up by strPkid rather than by branch and customer.
                        Str = objdal.FnGetHist(strUnqID, strPkid)
                        If Str(0) = "1" Then
                            dsun = objTheDll.FnXMLToDS(Str(1))
                            dsun.Tables(0).TableName = "ITEMDET"
                            ' History rows fill the grid in the same ITEMDET attribute format.
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsun)
                            StrRet(0) = -1
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"))
                        End If
                    End If
            End Select
            ' Every tag falls through to here. This overwrites any element 1 set inside the
            ' branches, so the caller always gets dsRtn plus StrErrMsg.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Closes the connection named by strUnqID whether the method returned or threw.
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Saves the screen according to the operation tag: NC/GC/MC validate and write the record,
    ''' optionally queueing it for approval; NF/GF save or update a draft; A approves a queued
    ''' entry; R rejects one. Each write path runs in one transaction keyed by strUnqID and commits
    ''' only when StrCommitFld is still "-1".
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
        Try
            Dim StrUpdUser, StrUpdSend, StrCrUsr As String
            Dim StrEditStatus As String = "N"
            Dim StrConfSt As String = "Y"
            Dim dsun As New DataSet
            Dim strun(2), StrApprv(2) As String
            Dim Estat As String = "-1"
            Dim strEditUserConfpend, strEditSendappr As String
            ' Defaults are set before parsing so every branch starts from success and a clean
            ' commit flag.
            StrRet(0) = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strTblName = dsRtn.Tables("CUS_tMemPrefInvestments").TableName
            StrDispFld = dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId")
            StrBrid = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            StrCusId = dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("CusId")
            strScrMVal = StrBrid + "|" + StrCusId
            strPkid = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId
            ' This snapshot of dsRtn is the XML stored by the NF and GF draft branches. The commit
            ' branches rebuild strXML after changing the grid.
            strXML = objTheDll.FnDSToXML(dsRtn)
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            Select Case strOPRTN
                ' NC, GC and MC share one path. GC also deletes the draft and MC adds a P001
                ' message at the end.
                Case "NC", "GC", "MC"
                    Dim CopyCntrl, AuthRecFlg As Integer
                    StrEditStatus = "N"
                    StrConfSt = "Y"
                    CopyCntrl = 0

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' Three outcomes: "-1" inserts and may queue, "1" inserts or updates depending
                    ' on the approval setting, anything else fails with E001 before any
                    ' transaction starts.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)
                    If StrLclRet(0) = "-1" Then

                        ' A second validation step. A "0" result returns at once with its message
                        ' in element 1, without the rebuilt screen XML. No transaction is open
                        ' yet; Finally only closes the connection.
                        strun = objbl.FnRecordValidation(strUnqID, XMLStr)

                        If strun(0) = "0" Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = strun(1)
                            Return StrLclRet
                        End If
                        Dim StrDs As String
                        ' The submitted grid comes from dsobj, the unmodified parse, and is
                        ' re-stored in attribute format in dsRtn before serialization.
                        StrDs = dsobj.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml")
                        dsun = objTheDll.FnXMLToDS(StrDs)
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsun)
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        objdal.ScrXmlCaption = _ScrXmlCaption
                        StringXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                        ' The transaction is begun only after both validations pass, so an early
                        ' return leaves nothing to roll back.
                        objDATxn.FuncBeginTransaction(strUnqID)
                        TxnFlag = True

                        ' On "-1" the returned element 1 replaces StrErrMsg. On anything else
                        ' StrCommitFld becomes "0" just below.
                        StrLclRet = objdal.FnInsMemPrefInv(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, StrEditStatus, StrConfSt, CopyCntrl, AllowOverride, strOPRTN, strLang)
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = StrLclRet(1)
                        End If


                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        Dim IntCnt As Integer
                        ' After the insert, every grid row is marked "U" before the snapshot that
                        ' may be queued for approval is taken.
                        For IntCnt = 0 To dsun.Tables(0).Rows.Count - 1
                            dsun.Tables(0).Rows(IntCnt).Item("GrdRecStatus") = "U"
                        Next
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsun)

                        strXML = objTheDll.FnDSToXML(dsRtn)

                        ' FnChkApprv element 0 is converted with CDbl. Any non-zero value queues
                        ' the record for approval, and a non-numeric value throws. A zero value
                        ' skips the queue and keeps the insert alone.
                        StrApprv = objuna.FnChkApprv(strUnqID, strMnuID)
                        If Not (CDbl(StrApprv(0)) = 0) Then
                            If Not (_ParentMnuId = "") Then
                                ' When a parent screen is set and it has no queued entry ("0"),
                                ' the parent XML is queued first. This screen's entry follows only
                                ' if that succeeds.
                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                                If StrLclRet(0) = "0" Then
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                    If StrLclRet(0) = "-1" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    Else
                                        StrCommitFld = "0"
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If
                            Else
                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                        ' Commit or roll back both the insert and the queue writes together, and
                        ' report "-1" or "0".
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    ElseIf StrLclRet(0) = "1" Then


                        ' The "1" outcome repeats the second validation with the same early return
                        ' on "0".
                        strun = objbl.FnRecordValidation(strUnqID, XMLStr)
                        If strun(0) = "0" Then
                            StrLclRet(0) = "0"
                            StrLclRet(1) = strun(1)
                            Return StrLclRet
                        End If

                        Dim StrDs As String
                        StrDs = dsobj.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml")
                        dsun = objTheDll.FnXMLToDS(StrDs)
                        ' The approval setting is read before the transaction begins. Here it is
                        ' compared as the string "0", not converted with CDbl.
                        StrApprv = objuna.FnChkApprv(strUnqID, strMnuID)
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        objdal.ScrXmlCaption = _ScrXmlCaption
                        StringXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                        objDATxn.FuncBeginTransaction(strUnqID)
                        TxnFlag = True
                        If StrApprv(0) = "0" Then

                            ' No approval step: the record is updated directly through
                            ' FnUpdMemPrefInv instead of being inserted.
                            StrLclRet = objdal.FnUpdMemPrefInv(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, "N", 1, strOPRTN, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        Else
                            ' With approval, a "0" result (nothing queued yet) inserts the record
                            ' and adds a new queue entry. Any other result inserts and updates the
                            ' existing queue entry.
                            strun = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            If strun(0) = "0" Then

                                StrLclRet = objdal.FnInsMemPrefInv(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, StrEditStatus, StrConfSt, CopyCntrl, AllowOverride, strOPRTN, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                                Dim intcnt As Integer
                                For intcnt = 0 To dsun.Tables(0).Rows.Count - 1
                                    dsun.Tables(0).Rows(intcnt).Item("grdrecstatus") = "U"
                                Next
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsun)

                                ' strscreenxml is rebuilt after marking grid rows "U" and is the
                                ' snapshot passed to the queue.
                                strscreenxml = objTheDll.FnDSToXML(dsRtn)
                                If Not (_ParentMnuId = "") Then

                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, _ParentXML)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                        If StrLclRet(0) = "-1" Then

                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"
                                            End If
                                        Else
                                            StrCommitFld = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                    If StrLclRet(0) <> "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If

                            Else
                                ' A queued entry already exists, so after the insert it is
                                ' overwritten through FnUpdateUnAuth instead of inserting a second
                                ' one.
                                StrLclRet = objdal.FnInsMemPrefInv(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, StrEditStatus, StrConfSt, CopyCntrl, AllowOverride, strOPRTN, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                Dim intcnt As Integer
                                For intcnt = 0 To dsun.Tables(0).Rows.Count - 1
                                    dsun.Tables(0).Rows(intcnt).Item("grdrecstatus") = "U"
                                Next
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsun)

                                strscreenxml = objTheDll.FnDSToXML(dsRtn)

                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strscreenxml, strUsrID, strDtTime)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                        ' For GC the draft is deleted in the same transaction, so a failed delete
                        ' also rolls back the record writes.
                        If strOPRTN = "GC" Then
                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strPkid)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        ' The P001 message is appended for MC whether the transaction later
                        ' commits or rolls back.
                        If strOPRTN = "MC" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"))
                        End If
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    Else
                        ' Validation gave neither "-1" nor "1": E001 is reported and no
                        ' transaction was started.
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                    End If


                ' NF stores the whole screen XML as a new draft under strScrMVal.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strUnqID)
                    TxnFlag = True
                    ' The returned array replaces StrRet, so its element 0 drives both the message
                    ' choice and the commit.
                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strXML, strUsrID, strDtTime)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
                ' GF updates the draft named by HDU_PK_ID, read here from dsobj rather than dsRtn.
                Case "GF"
                    ds = New DataSet
                    strPkid = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    objDATxn.FuncBeginTransaction(strUnqID)
                    TxnFlag = True
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strPkid, StrDispFld, strXML, strUsrID, strDtTime)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrRet(1) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                ' A approves the queued entry for strScrMVal. FnApprove's element 0 chooses the
                ' outcome: "1" applies the queued data; "2" only sets message P014 and leaves the
                ' commit flag unchanged; "3", "4" and "5" force a rollback with their own message
                ' codes.
                Case "A"
                    Dim dsAppr, dsmain, DsTemp As New DataSet
                    Dim dsxml As New DataSet
                    Dim strErrCode As String
                    Dim intappcnt As Integer
                    Dim StrAprRet() As String
                    Dim intcnt, IntCnt1 As Integer
                    strEditUserConfpend = "N"
                    intappcnt = 1
                    strEditSendappr = "Y"

                    objDATxn.FuncBeginTransaction(strUnqID)
                    TxnFlag = True
                    StrAprRet = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                    If StrAprRet(0) = "1" Then
                        ' The returned dataset's first cell holds the queued screen XML. It is
                        ' parsed into dsAppr and copied so the extra columns can be added to the
                        ' copy.
                        DsTemp = objTheDll.FnXMLToDS(StrAprRet(1))
                        dsAppr = objTheDll.FnXMLToDS(DsTemp.Tables(0).Rows(0).Item(0))
                        dsxml = dsAppr.Copy

                        ' Each column after the first, in every returned table, is added to
                        ' CUS_tMemPrefInvestments with row 0's value. For example, a table with
                        ' columns XML, A, B adds A and B; a name already in the copy makes
                        ' FnAssignToDS throw.
                        For intcnt = 0 To DsTemp.Tables.Count - 1
                            For IntCnt1 = 1 To DsTemp.Tables(intcnt).Columns.Count - 1
                                FnAssignToDS(dsxml, DsTemp.Tables(intcnt).Columns(IntCnt1).ToString, DsTemp.Tables(intcnt).Rows(0).Item(IntCnt1))
                            Next
                        Next
                        strXML = objTheDll.FnDSToXML(dsxml)
                        ' The approved data is written with "N" and 1 as the status arguments, in
                        ' contrast to "R" and 0 in the reject branch.
                        StrLclRet = objdal.FnUpdMemPrefInv(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strEditUserConfpend, intappcnt, strOPRTN, strLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' The queue entry is removed in the same transaction, so a failed delete
                        ' also undoes the update.
                        StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            strErrCode = "P003"
                        Else
                            strErrCode = "E001"
                        End If
                    ElseIf StrAprRet(0) = "2" Then
                        strErrCode = "P014"
                    ElseIf StrAprRet(0) = "3" Then
                        strErrCode = "P007"
                        StrCommitFld = "0"
                    ElseIf StrAprRet(0) = "4" Then
                        strErrCode = "V040"
                        StrCommitFld = "0"
                    ElseIf StrAprRet(0) = "5" Then
                        strErrCode = "P008"
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "-1"
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                        StrRet(0) = "0"
                    End If
                    ' Appended after commit or rollback, using the code picked above.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objTheDll.FNReadResource(strErrCode, strLang, "MSG"))

                ' R rejects the queued entry and then writes the current screen with "R" and 0.
                ' Both calls must return "-1" for the commit and the P004 message.
                Case "R"
                    Dim strOPRAppr As String
                    Dim intAppCnt As Integer
                    strOPRAppr = "R"
                    intAppCnt = 0
                    strEditSendappr = "N"
                    objDATxn.FuncBeginTransaction(strUnqID)
                    TxnFlag = True
                    StringXml = objTheDll.FnDSToXML(dsRtn)
                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    StrLclRet = objdal.FnUpdMemPrefInv(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, strOPRAppr, intAppCnt, strOPRTN, strLang)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"))
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"))
                        StrRet(0) = "0"
                    End If

                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

            End Select
            ' Every branch ends here with dsRtn and the accumulated messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            ' Reached after a normal return too. TxnFlag is false after every explicit commit or
            ' rollback, so this rollback fires only when an exception left the transaction open.
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

    End Function
    ''' <summary>
    ''' Deletes the record for the parsed branch and customer. The transaction starts before the tag
    ''' is checked, so for any tag other than "D" it stays open until the Finally block rolls it
    ''' back.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        Try
            StrRet(0) = "-1"
            StrCommitFld = "-1"
            FnAssgnEvToStr(strXML, ColnEntVar, dsobj)

            'Xml to Ds and back to Xml
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            ' The same row-0 reads as the other entry points. HDU_PK_ID is not read here.
            strTblName = dsRtn.Tables("CUS_tMemPrefInvestments").TableName
            StrDispFld = dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("DCusId")
            StrBrid = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            StrCusId = dsRtn.Tables("CUS_tMemPrefInvestments").Rows(0).Item("CusId")
            strScrMVal = StrBrid + "|" + StrCusId
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID)
            TxnFlag = True
            Select Case strOPRTN
                Case "D"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' When validation returns "-1", queued entries are deleted first and then the
                    ' record. Any other result first runs FnPrefInvseditChk and needs "-1" from it
                    ' before doing the same two deletes.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                    If StrLclRet(0) = "-1" Then
                        ' Queue entries for this record are removed before the record itself, and
                        ' both sit in one transaction.
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objdal.FnDelPrefInv(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then

                                ' Success appends P002. The status stays "-1" from FnDelPrefInv.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                StrLclRet(1) = StrErrMsg
                            Else

                                ' The data-layer message replaces StrErrMsg and the status becomes
                                ' "0".
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"
                            End If
                        End If
                    Else
                        ' Only element 0 is replaced here, so element 1 still holds the validation
                        ' message until later steps overwrite it.
                        StrLclRet(0) = objdal.FnPrefInvseditChk(strUnqID, StrBrid, StrCusId)
                        If StrLclRet(0) = "-1" Then
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objdal.FnDelPrefInv(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                                If StrLclRet(0) = "-1" Then

                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"))
                                    StrLclRet(1) = StrErrMsg
                                Else

                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        End If
                    End If
                    ' The commit or rollback covers both the queue and record deletes.
                    If StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select

            ' The status returned is the last value in StrLclRet(0), so it reflects the last step
            ' that ran.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)
            Return StrRet
        Catch ex As Exception
            Throw
        Finally
            If TxnFlag = True Then
                objDATxn.FuncRollbackTransaction(strUnqID)
            End If
            objDATxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Prepares a new screen without touching the database: it copies evBrId into
    ''' TBLCONTROL.OprBrID and returns the XML with status "-1". Its local dsobj and StrRet hide the
    ''' class fields of the same names, and FnAssgnEvToStr is not called, so the shared event fields
    ''' are not refreshed.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsupd As New DataSet
            Dim dsobj As New DataSet
            Dim StrRet(2) As String

            ' The DETAIL name is set before parsing, so the rebuilt XML keeps that dataset name.
            dsupd.DataSetName = "DETAIL"
            ' The first overload fills the entity collections and dsupd using the schema. The
            ' second extracts the event values into dsobj, where evBrId is read.
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, dsupd, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strxml, dsobj, dsupd, StrErrMsg)

            dsupd.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = dsobj.Tables(0).Rows(0).Item("evBrId")

            StrRet(0) = "-1"
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsupd, StrErrMsg)
            Return StrRet
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses the event part of the XML into the shared fields that every entry point depends on.
    ''' DS is replaced with a new DataSet, so the caller's reference points at the fresh parse
    ''' afterwards.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            DS = New DataSet
            Dim DS1 As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, _ScrXmlSchema)
            objXMLMsg.FuncGetXMLString(strXML, DS1, DS, StrErrMsg)
            ' Reads row 0 of the first event table. Each ev column read here must be present in
            ' the input.
            strScrID = DS1.Tables(0).Rows(0).Item("evScrId")
            strUsrID = DS1.Tables(0).Rows(0).Item("evUsrId")
            strOPRTN = DS1.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = DS1.Tables(0).Rows(0).Item("evMnuId")
            strDtTime = DS1.Tables(0).Rows(0).Item("evDateTime")
            StrOprBrId = DS1.Tables(0).Rows(0).Item("evBrId")
            ' User, screen and timestamp are joined and spaces removed. For example, "U1", "S2"
            ' and "12 45" give "U1S21245", the name used for the connection and transaction.
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")
            strLang = DS1.Tables(0).Rows(0).Item("evUsrBrwLang")
            strbusnsdt = DS1.Tables(0).Rows(0).Item("evBusnsDt")
            ' The connection string comes from configuration, not from the screen XML.
            strConn = objBConfg.GetCnStr
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Adds ItmName as a string column to CUS_tMemPrefInvestments and writes the same ItmVal into
    ''' each row it visits. DataColumnCollection.Add throws when the name already exists, and that
    ''' exception is rethrown to the approval branch.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim IntCnt As Integer
            DSet.Tables("CUS_tMemPrefInvestments").Columns.Add(ItmName, Type.GetType("System.String"))
            For IntCnt = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("CUS_tMemPrefInvestments").Rows(IntCnt).Item(ItmName) = ItmVal.ToString
            Next
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items for a purpose code as XML. strPurpose is passed unchanged to
    ''' objsys.FnRtnListItem together with two empty collections. The parse only sets strUnqID and
    ''' the other shared fields.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
        Dim DSMain As New DataSet
        Dim CollMain As New Collection
        Dim CollName As New Collection
        Try
            ' Run for the shared fields, strUnqID in particular, which names the list query.
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            Select Case strPurpose
                Case "BSOPR"

                Case "CY"
            End Select

            ' FuncInitComp is called on objsys before each list query.
            objsys.FuncInitComp()
            DSMain = objsys.FnRtnListItem(strUnqID, strPurpose, CollName, CollMain)
            Dim strListitemXML As String
            ' The returned dataset is serialized whole into the result string.
            strListitemXML = objTheDll.FnDSToXML(DSMain)
            Return strListitemXML
        Catch ex As Exception
            Throw
        Finally
            ' Runs after the return value has been computed, so it does not affect the returned
            ' XML.
            DSMain = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Stored only. Nothing in this class reads _ParentScrId beyond this getter.
    ''' </summary>
    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property
    ''' <summary>
    ''' A non-empty value makes the commit paths of FnSetToDB also queue ParentXML under this menu
    ''' id. It must be set before FnSetToDB is called.
    ''' </summary>
    Public Property ParentMnuId() As String
        Get
            Return _ParentMnuId
        End Get
        Set(ByVal value As String)
            _ParentMnuId = value
        End Set
    End Property
    ''' <summary>
    ''' The parent screen's XML, queued as-is when its menu id has no pending entry.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property
    ''' <summary>
    ''' Must be set before calling the entry points. It is used to parse every incoming XML and is
    ''' copied into objbl and objdal before validation and writes.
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
    ''' Copied into objbl and objdal alongside the schema before each validation or write.
    ''' </summary>
    Public Property ScrXmlCaption() As String
        Get
            Return _ScrXmlCaption
        End Get
        Set(ByVal value As String)
            _ScrXmlCaption = value
        End Set
    End Property

End Class
End Namespace
