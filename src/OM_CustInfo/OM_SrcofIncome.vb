' Handles a source-of-income screen whose requests and replies are XML strings, and routes each
' request by its operation tag to fetch, save, approve, reject, draft or delete logic. The fetch,
' save and delete entry points first call FnAssgnEvToStr to fill instance fields, then build the
' key "BrID|CusId" used for approval-queue and status lookups. Work goes to objbl for validation,
' objdal for the main table, objuna for the approval queue and objDraft for drafts, all under one
' connection id. Replies are arrays with slot 0 as status and slot 1 as the screen XML rebuilt
' from dsRtn. Because this state lives in fields, an instance must handle only one request at a
' time.
Imports System.Data
Imports System.Math
Imports System.Data.OleDB
Imports System.Exception
Imports WELNONOFRW
Imports WELNONOFRW.FRW

Namespace OM_CustInfo
    ''' <summary>
    ''' Holds per-request state in fields, so each public call overwrites what the previous call
    ''' left. Status strings follow the convention "-1" for success and "0" for failure, though some
    ''' paths pass on other codes from the called components unchanged.
    ''' </summary>
    Public Class OM_SrcofIncome
        ''' <summary>
        ''' StrRet is the array handed back to callers and StrLclRet holds results of intermediate
        ''' calls. Each is declared with upper bound 2, so each has three slots, but only slot 0
        ''' (status) and slot 1 (payload or message) are read or written here. Because StrRet is a
        ''' field and an array is a reference type, the array returned to a caller is the same
        ''' object the next call on this instance writes into.
        ''' </summary>
        Private StrRet(2), StrLclRet(2) As String
        Private strXML As String
        Private strScrID As String
        Private strUsrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private StringXml As String
        Private strScrMVal As String
        Private strTblName As String
        Private strConn As String
        ''' <summary>
        ''' strUnqID is built in FnAssgnEvToStr from user, screen and event time with spaces
        ''' removed, and is the id passed to every connection and transaction call on objDATxn.
        ''' strPkid comes from TBLCONTROLDEF.HDU_PK_ID and keys draft, unauth and history lookups.
        ''' strDtTime is the request's evDateTime and is passed to every insert and update as the
        ''' action time.
        ''' </summary>
        Private strUnqID, strPkid, strDtTime As String
        Private strscreenxml As String
        ''' <summary>
        ''' Filled by FuncGetXMLString, changed through FnChngEntColValues (evRecModifiedStatus,
        ''' evModifiedBy, evModifiedDate) and FnReturnRecStatusEnt, then passed back into
        ''' FuncSetXMLString, so those changes reach the reply XML.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' Starts as an empty ERRMSG element. FuncAppendMessage calls build on the current value,
        ''' and some failure paths replace it with a message string from a called component. Nothing
        ''' in this class resets it to the initial value, so appended messages can carry over
        ''' between calls on one instance.
        ''' </summary>
        Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
        ''' <summary>
        ''' dsobj receives the plain parse made in FnAssgnEvToStr. The G path reads the draft key
        ''' from it, the V and H paths validate XML built from it, and the NF and GF draft paths
        ''' store it.
        ''' </summary>
        Private dsobj As New DataSet
        ''' <summary>
        ''' ds is filled by FnRtnListItem's parse and is replaced with an empty DataSet in the GF
        ''' path.
        ''' </summary>
        Private ds As New DataSet
        ''' <summary>
        ''' dssel receives the main-table grid rows that the fetch path reads when no pending
        ''' approval record exists.
        ''' </summary>
        Private dssel As New DataSet
        ''' <summary>
        ''' dsun holds the outer dataset returned from the approval-queue lookup; its first cell
        ''' carries the pending screen XML.
        ''' </summary>
        Private dsun As New DataSet
        ''' <summary>
        ''' Set to True right after each FuncBeginTransaction and back to False after commit or
        ''' rollback. The Finally blocks roll back when it is still True, so an exception raised
        ''' between begin and the commit decision does not leave the transaction open on the shared
        ''' connection id.
        ''' </summary>
        Private TxnFlag As Boolean
        Private StrBrid As String
        Private StrCusId As String
        Private strLang As String
        Private strbusnsdt As String
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        ''' <summary>
        ''' StrOprBrId is the operator's branch from evBrId and is written into TBLCONTROL.OprBrID.
        ''' It is distinct from StrBrid, which is the record's own branch from CUS_tCusMst.BrID.
        ''' StrDispFld is the DCusId text passed to draft and unauth inserts as the display value.
        ''' </summary>
        Private StrOprBrId, StrDispFld As String
        Private dsStat As New DataSet
        Private StrRetLcl(2) As String
        Private Ret(2) As String
        Private dsDesc As New DataSet
        ''' <summary>
        ''' Starts at "-1" for each save or delete call, and any failing step sets it to "0". It is
        ''' checked once after all steps, so one failed step rolls back every write made in the same
        ''' transaction.
        ''' </summary>
        Private StrCommitFld As String
        Private dsRtn As New DataSet
        Private StrEdit As String
        ''' <summary>
        ''' Converts between XML strings and DataSets (FnXMLToDS, FnDSToXML, FnXMLInAttrFrmt) and
        ''' reads localized message text with FNReadResource, which every message code appended in
        ''' this class goes through.
        ''' </summary>
        Private objTheDll As New FRW.TTDeveloper.StrManip


#Region "Object decaration"
        Private objDraft As New FRW.TTDraft.DAL_Draft 'DraftFUN obj
        Private objXMLMsg As New FRW.TTXMLMessage.clsXMLMessage 'clsXMLMessage obj
        Private objSeqGen As New FRW.TTSeqCreator.DAComCon_SeqCreator 'DBConnect obj
        Private objuna As New FRW.TTUnAuthorized.TTUnAuthorized 'obj for unauthorised
        Private objdal As New DAL_CustInfo.DAL_SrcofIncome 'Dal tjhemeprocbs obj
        Private objBSGen As New WELNONOGEN.clsWELNONOGEN 'WELNONO general obj
        Private objBConfg As New FRW.CBS_Config.CBS_Config 'CBS config obj
        Private objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon ' data layer obj
        Private objbl As New BL_CustInfo.BL_SrcofIncome 'BL tjhemeprocbs obj
        Private objadd As New DAL_Address
        Private objsys As New DAL_WELNONO.clsWELNONO 'tjhemeprocbs sys obj
#End Region

        ''' <summary>
        ''' Loads a record for display. The method parses the request, reads the record keys, opens
        ''' the connection and then branches on strOPRTN. No transaction is opened here. The
        ''' returned slot 1 is always rebuilt from dsRtn after the branch, so every branch only
        ''' needs to leave dsRtn, ColnEntVar and StrErrMsg in the state the screen should show. The
        ''' Finally block closes the connection even when an exception is rethrown.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                '****Common code needes to be called to assign the XML object model variable to string varibales
                'and DataSet as part of object model Array value

                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                ' The lines that follow assume dsRtn contains the tables CUS_tSrcofIncome,
                ' CUS_tCusMst, TBLCONTROLDEF and TBLCONTROL, each with at least one row. A missing
                ' table or an empty table makes these reads throw, and the exception propagates to
                ' the caller after the connection is closed.
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                strTblName = dsRtn.Tables("CUS_tSrcofIncome").TableName
                StrDispFld = CStr(dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId"))
                StrBrid = CStr(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID"))
                StrCusId = CStr(dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("CusId"))
                ' Example: BrID "001" and CusId "C42" give "001|C42". This string identifies the
                ' record to the approval-queue and record-status calls.
                strScrMVal = StrBrid & "|" & StrCusId
                strPkid = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                ' Stamps the operator branch into the screen data before XMLStr is rebuilt, so
                ' both validation and the reply see it.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId
                ' XMLStr is replaced with a serialization of dsRtn, so FnRecValdtn below validates
                ' the data with OprBrID already set rather than the raw request.
                XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)        '* Return Message
                '*** Open DB connection using common component
                objDATxn.FuncCreateConnection(strUnqID, strConn)

                ' N and M share one path. G loads a draft, U loads an approval-queue entry by key,
                ' V and H load grid or history data, and any other tag only re-serializes the
                ' parsed request.
                Select Case strOPRTN
                    Case "N", "M"

                        '*Set values to BL object
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        ' The validation result is read by its first slot: "-1" keeps the request
                        ' data and adds descriptions; "1" looks the record up in the approval
                        ' queue and then in the main table; any other value is returned as a
                        ' failure using the validator's message.
                        StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)
                        If StrLclRet(0) = "-1" Then  '*If Validn is Ok
                            ' FnGetDescFld returns XML whose first table carries BrName and
                            ' CustomerName. Those columns are renamed to DBrId and DCusId so they
                            ' match the screen columns they are copied into. If the lookup does
                            ' not return "-1", the description columns are left untouched and the
                            ' status is still success.
                            Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                            If Ret(0) = "-1" Then
                                dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tSrcofIncome"
                                dsDesc.Tables("CUS_tSrcofIncome").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tSrcofIncome").Columns("CustomerName").ColumnName = "DCusId"
                                ' Columns are added only when absent, because adding a column name
                                ' a table already has throws.
                                If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                End If
                                If Not dsRtn.Tables("CUS_tSrcofIncome").Columns.Contains("DCusId") Then
                                    dsRtn.Tables("CUS_tSrcofIncome").Columns.Add("DCusId")
                                End If
                                ' Only row 0 of each table is filled; the description table must
                                ' have at least one row or this read throws.
                                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DBrId")
                                dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId")
                            End If
                            ' Success is reported whether or not the description lookup succeeded.
                            StrRet(0) = "-1"
                        Else
                            If StrLclRet(0) = "1" Then
                                Dim dsobj1 As New DataSet
                                ' FnFetchFrmUnAuth searches the approval queue by menu, record key
                                ' and operator branch. Its whole result array replaces StrRet, so
                                ' in the "6" branch below slot 0 stays "6" and the caller receives
                                ' that code instead of "-1".
                                StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)    '* Checking record is in UnAuth Tbl
                                If StrRet(0) = "6" Then                'If Record exists in UnAuth
                                    ' Same description copy as in the valid path, applied to the
                                    ' request data because an approval-queue entry exists.
                                    Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                    If Ret(0) = "-1" Then
                                        dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                        dsDesc.Tables(0).TableName = "CUS_tSrcofIncome"
                                        dsDesc.Tables("CUS_tSrcofIncome").Columns("BrName").ColumnName = "DBrId"
                                        dsDesc.Tables("CUS_tSrcofIncome").Columns("CustomerName").ColumnName = "DCusId"
                                        If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                            dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                        End If
                                        If Not dsRtn.Tables("CUS_tSrcofIncome").Columns.Contains("DCusId") Then
                                            dsRtn.Tables("CUS_tSrcofIncome").Columns.Add("DCusId")
                                        End If
                                        dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DBrId")
                                        dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId")
                                    End If
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", strLang, "MSG"), "")
                                    ' Slot 1 set here is overwritten by the serialization that
                                    ' follows the Select, which rebuilds it from the same dsRtn
                                    ' and message.
                                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                Else
                                    ' For any code other than "0" and "6", slot 1 holds an outer
                                    ' XML whose first cell is the stored screen XML. dsRtn is
                                    ' replaced by that inner data, so the reply shows the pending
                                    ' version. Slot 0 keeps the code returned by the lookup.
                                    If Not StrRet(0) = "0" Then
                                        dsun = objTheDll.FnXMLToDS(StrRet(1), "")
                                        dsRtn = objTheDll.FnXMLToDS(CStr(dsun.Tables(0).Rows(0)(0)), "")
                                        ' When the restored data's first table has no rows, the
                                        ' status and description steps are skipped and the
                                        ' restored data is returned as is.
                                        If dsRtn.Tables(0).Rows.Count > 0 Then
                                            ' Passes ColnEntVar so record-status entries can be
                                            ' set for this screen. This path passes "N" as the
                                            ' first flag, while the V path passes "Y".
                                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                            If strOPRTN = "M" Then
                                                ' Only for M: SendToEdit, LstModBy and LstModDt from
                                                ' the first row are copied into the
                                                ' evRecModifiedStatus, evModifiedBy and
                                                ' evModifiedDate entries. The result must have at
                                                ' least one row when it reports "-1".
                                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId) '## Rec Status Fetch Function.
                                                If StrRetLcl(0) = "-1" Then
                                                    dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsStat.Tables(0).Rows(0).Item("SendToEdit")))
                                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsStat.Tables(0).Rows(0).Item("LstModBy")))
                                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsStat.Tables(0).Rows(0).Item("LstModDt")))
                                                End If
                                            End If
                                            ' Same description copy, now applied to the data
                                            ' restored from the approval queue.
                                            Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                            If Ret(0) = "-1" Then
                                                dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                                dsDesc.Tables(0).TableName = "CUS_tSrcofIncome"
                                                dsDesc.Tables("CUS_tSrcofIncome").Columns("BrName").ColumnName = "DBrId"
                                                dsDesc.Tables("CUS_tSrcofIncome").Columns("CustomerName").ColumnName = "DCusId"
                                                If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                                End If
                                                If Not dsRtn.Tables("CUS_tSrcofIncome").Columns.Contains("DCusId") Then
                                                    dsRtn.Tables("CUS_tSrcofIncome").Columns.Add("DCusId")
                                                End If
                                                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DBrId")
                                                dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId")
                                            End If
                                        End If
                                    Else
                                        '*Set values to DAL object
                                        Dim arrData() As String
                                        ' When the code is "0" there is no pending entry, so the
                                        ' grid is read from the main table by branch and customer.
                                        arrData = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)
                                        If arrData(0) = "-1" Then
                                            dssel = objTheDll.FnXMLToDS(arrData(1), "")
                                            ' The grid rows are named ITEMDET before formatting
                                            ' into Address_GrdXml; the save path parses this
                                            ' column back with FnXMLToDS.
                                            dssel.Tables(0).TableName = "ITEMDET"
                                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)
                                            StrEdit = dsRtn.Tables("TBLCONTROL").Rows(0).Item(0)
                                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = StrEdit
                                            ' Record-status and modification entries are set in
                                            ' the same way as for the approval-queue case above.
                                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                            If strOPRTN = "M" Then
                                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId) '## Rec Status Fetch Function.
                                                If StrRetLcl(0) = "-1" Then
                                                    dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsStat.Tables(0).Rows(0).Item("SendToEdit")))
                                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsStat.Tables(0).Rows(0).Item("LstModBy")))
                                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsStat.Tables(0).Rows(0).Item("LstModDt")))
                                                End If
                                            End If
                                            ' Same description copy, applied after loading from
                                            ' the main table.
                                            Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                            If Ret(0) = "-1" Then
                                                dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                                dsDesc.Tables(0).TableName = "CUS_tSrcofIncome"
                                                dsDesc.Tables("CUS_tSrcofIncome").Columns("BrName").ColumnName = "DBrId"
                                                dsDesc.Tables("CUS_tSrcofIncome").Columns("CustomerName").ColumnName = "DCusId"
                                                If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                                End If
                                                If Not dsRtn.Tables("CUS_tSrcofIncome").Columns.Contains("DCusId") Then
                                                    dsRtn.Tables("CUS_tSrcofIncome").Columns.Add("DCusId")
                                                End If
                                                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DBrId")
                                                dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId")
                                            End If
                                            StrRet(0) = "-1"
                                        Else
                                            ' The record is found neither in the approval queue
                                            ' nor in the main table, so V017 is appended and
                                            ' failure is returned.
                                            StrRet(0) = "0"
                                            StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                                        End If
                                    End If
                                End If
                            Else
                                ' The validator's message replaces StrErrMsg instead of being
                                ' appended to it, and slot 1 is rebuilt from the request data.
                                StrRet(0) = "0"
                                StrErrMsg = StrLclRet(1)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            End If
                        End If

                    Case "G"

                        ' Loads a saved draft. The key is taken from dsobj rather than dsRtn, and
                        ' an empty key returns success with the request data unchanged.
                        Dim dsdraft As New DataSet
                        '*Get data from Draft
                        strPkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                        If Not strPkid = "" Then
                            Dim arrstr() As String
                            ' The draft's outer XML has the screen XML in its first cell, which is
                            ' parsed again to replace dsRtn.
                            arrstr = objDraft.FnGetDraft(strUnqID, strPkid)
                            If arrstr(0) = "-1" Then
                                dsdraft = objTheDll.FnXMLToDS(arrstr(1), "")         '* Converting string to dataset
                                dsRtn = objTheDll.FnXMLToDS(CStr(dsdraft.Tables(0).Rows(0).Item(0)), "")
                                ' The key is written back into the loaded data so a later GF or GC
                                ' save on this screen finds the same draft.
                                dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPkid
                                StrRet(0) = CStr(-1)
                            Else
                                StrRet(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            End If
                        Else
                            StrRet(0) = CStr(-1)
                        End If

                    ' Loads the approval-queue entry by key. A key of "-1" is treated as no record
                    ' and fails with V017.
                    Case "U"

                        If strPkid = "-1" Then
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        Else
                            Dim dsundraft As New DataSet
                            '*Get data from Un-Auth
                            Dim arrstr() As String
                            arrstr = objuna.FnGETUnAuth(strUnqID, strPkid)
                            If arrstr(0) = "-1" Then
                                dsundraft = objTheDll.FnXMLToDS(arrstr(1), "")             '* Converting string to dataset
                                ' As with drafts, the first cell of the outer result holds the
                                ' screen XML, which replaces dsRtn.
                                dsRtn = objTheDll.FnXMLToDS(CStr(dsundraft.Tables(0).Rows(0).Item(0)), "")
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                '## Rec Status Fetch Function.
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                If StrRetLcl(0) = "-1" Then
                                    dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                    '** --- Assigning Values
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsStat.Tables(0).Rows(0).Item("SendToEdit")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsStat.Tables(0).Rows(0).Item("LstModBy")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsStat.Tables(0).Rows(0).Item("LstModDt")))
                                    '## Rec Status 
                                End If
                                StrRet(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                                StrRet(0) = "0"
                            End If
                        End If
                    ' Validation here uses XML built from dsobj and must return exactly "1"; any
                    ' other result, including "-1", fails with V017.
                    Case "V"

                        Dim dsAgt As New DataSet
                        Dim dtAgt As New DataTable
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                        If Not StrLclRet(0) = "1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                            StrRet(0) = "0"
                        Else
                            Dim Ret() As String
                            ' The main-table grid is read into Address_GrdXml. Record-status
                            ' entries are set with "Y" as the first flag.
                            Ret = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)
                            If Ret(0) = "-1" Then
                                dsAgt = objTheDll.FnXMLToDS(Ret(1), "")
                                dsAgt.Tables(0).TableName = "ITEMDET"
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsAgt)
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                '## Rec Status Fetch Function.
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                                If StrRetLcl(0) = "-1" Then
                                    dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")
                                    '** --- Assigning Values
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsStat.Tables(0).Rows(0).Item("SendToEdit")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsStat.Tables(0).Rows(0).Item("LstModBy")))
                                    objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsStat.Tables(0).Rows(0).Item("LstModDt")))
                                    '## Rec Status 
                                End If
                                StrRet(0) = "-1"
                            Else
                                ' When the grid read fails, P019 is appended and slot 0 is still
                                ' "-1", so the caller has to look at the message to tell this case
                                ' apart.
                                StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"), "")
                                StrRet(0) = "-1"
                            End If
                        End If
                    ' History view: same validation rule as V (must be "1"). On failure the
                    ' validator's message replaces StrErrMsg.
                    Case "H"

                        Dim dshistory As New DataSet
                        Dim dtAgt As New DataTable
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))
                        If Not StrLclRet(0) = "1" Then
                            StrErrMsg = StrLclRet(1)
                            StrRet(0) = "0"
                        Else
                            Dim history() As String
                            ' FnGetHist reports success as "1", not "-1"; any other code appends
                            ' V017 under VALIDATION and fails.
                            history = objdal.FnGetHist(strUnqID, strPkid)
                            If history(0) = "1" Then
                                dshistory = objTheDll.FnXMLToDS(history(1), "")
                                dshistory.Tables(0).TableName = "ITEMDET"
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dshistory)
                                StrRet(0) = CStr(-1)
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                                StrRet(0) = "0"
                            End If
                        End If
                End Select
                ' Runs for every tag. For a tag that matches no case, slot 0 keeps whatever value
                ' earlier calls on this instance left in StrRet.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                Return StrRet

            Catch ex As Exception
                ' Rethrowing keeps the original stack trace; the Finally block still closes the
                ' connection.
                Throw
            Finally

                '** 'Close the DB connectin after completting the txn.
                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ' Insert Update Database
        Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()
            ' Saves, drafts, approves or rejects a record, again dispatched on strOPRTN. Every
            ' path that writes opens a RepeatableRead transaction on strUnqID, collects step
            ' outcomes in StrCommitFld, and then commits or rolls back once. AllowOverride is a
            ' String here and is passed straight to FnInsMemSrcInc. The reply has slot 0 as the
            ' status and slot 1 as dsRtn serialized with the accumulated messages.
            Try
                ' ModDelFlg and AprvFlg are used only by the insert in the validation "-1" path.
                Dim ModDelFlg As String = "N"
                Dim AprvFlg As String = "Y"
                Dim dsinsert As New DataSet
                Dim dsUnauth(2), ArrChk(2) As String
                Dim TblStatus As String
                TblStatus = "-1"
                ' Both are reset because they are fields: without this, a "0" left by an earlier
                ' failed call would force a rollback here. An unmatched tag therefore returns
                ' "-1".
                Me.StrRet(0) = "-1"
                StrCommitFld = "-1"

                FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                strTblName = dsRtn.Tables("CUS_tSrcofIncome").TableName
                StrDispFld = CStr(dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId"))
                StrBrid = CStr(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID"))
                StrCusId = CStr(dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("CusId"))
                strScrMVal = StrBrid & "|" & StrCusId
                strPkid = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId
                ' strXML starts as the plain request data from dsobj, and this is what NF and GF
                ' store as the draft. The NC, GC and MC path later replaces it with dsRtn.
                strXML = objTheDll.FnDSToXML(dsobj)

                '*** Open DB connection using common component
                objDATxn.FuncCreateConnection(strUnqID, strConn)

                Select Case strOPRTN
                    ' NC, GC and MC share one path, split on the validation result: "-1" inserts;
                    ' "1" updates directly or through the approval queue depending on FnChkApprv;
                    ' any other value fails with E001 without opening a transaction.
                    Case "NC", "GC", "MC"

                        ' These values are passed to FnInsMemSrcInc only in the validation "1"
                        ' path. AuthDtl is also passed in the "-1" path.
                        Dim strEditMode, strVoucAprvList As String
                        strEditMode = "N"
                        strVoucAprvList = "Y"
                        Dim AuthDtl As Integer
                        AuthDtl = 0

                        '*Set values to BL object
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)
                        '*If Validn is Ok
                        If StrLclRet(0) = "-1" Then
                            'Fetch Detail Grid values from Data set into Memory table
                            Dim GridXml As String = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml")
                            ' The grid XML is parsed and re-formatted with FnXMLInAttrFrmt before
                            ' it is saved, so Address_GrdXml holds the same layout that the fetch
                            ' path produces.
                            dsinsert = objTheDll.FnXMLToDS(GridXml, "")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsinsert)
                            '*Call the method available in DAL
                            objdal.ScrXmlSchema = _ScrXmlSchema
                            objdal.ScrXmlCaption = _ScrXmlCaption
                            Dim StrInsXml As String
                            ' The insert XML is built before the transaction opens, so it reflects
                            ' the re-formatted grid but not the status marks set below.
                            StrInsXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                            objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                            TxnFlag = True
                            ' On "-1" the insert's slot 1 becomes StrErrMsg; any other code marks
                            ' the transaction for rollback.
                            StrLclRet = objdal.FnInsMemSrcInc(strUnqID, strMnuID, StrInsXml, strDtTime, strUsrID, ModDelFlg, AprvFlg, AuthDtl, AllowOverride, strOPRTN, strLang)
                            If StrLclRet(0) = "-1" Then
                                StrErrMsg = StrLclRet(1)
                            End If
                            If Not StrLclRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                            ' Every grid row is marked GrdRecStatus "U" before the screen is
                            ' stored for approval. An empty grid skips the loop, and a missing
                            ' column throws.
                            For i = 0 To dsinsert.Tables(0).Rows.Count - 1
                                dsinsert.Tables(0).Rows(i).Item("GrdRecStatus") = "U"
                            Next
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsinsert)
                            ' strXML now holds the whole of dsRtn with the marked grid, and this
                            ' is the copy stored in the approval queue.
                            strXML = objTheDll.FnDSToXML(dsRtn)
                            ' A zero first slot from FnChkApprv means nothing is added to the
                            ' approval queue and only the insert above decides the commit.
                            dsUnauth = objuna.FnChkApprv(strUnqID, strMnuID)
                            If Not dsUnauth(0) = 0 Then
                                ' With a parent menu set, the parent's own entry is checked first.
                                ' When it is absent ("0"), ParentXML is queued under the parent
                                ' menu before this screen's entry. If that insert fails, the child
                                ' entry is skipped and everything rolls back. When the parent is
                                ' already queued, only this screen's entry is added.
                                If Not _ParentMnuId = "" Then
                                    StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                                    If StrLclRet(0) = "0" Then
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, ParentXML)
                                        If Not StrLclRet(0) = "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                        If StrLclRet(0) = "-1" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                            If Not StrLclRet(0) = "-1" Then
                                                StrCommitFld = "0"
                                            End If
                                        Else
                                            StrCommitFld = "0"
                                        End If
                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                        If Not StrLclRet(0) = "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    End If
                                Else
                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strXML)
                                    If Not StrLclRet(0) = "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If
                            End If
                            ' The commit decision is made once, after the main-table write and
                            ' every queue write, so either all of them persist or none do.
                            If StrCommitFld = "-1" Then
                                objDATxn.FuncCommitTransaction(strUnqID)
                                TxnFlag = False
                                Me.StrRet(0) = "-1"
                            Else
                                objDATxn.FuncRollbackTransaction(strUnqID)
                                TxnFlag = False
                                Me.StrRet(0) = "0"
                            End If
                        Else
                            'When Validn is NOT Ok
                            If StrLclRet(0) = "1" Then
                                Dim GridXml As String
                                GridXml = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml")
                                dsinsert = objTheDll.FnXMLToDS(GridXml, "")

                                ' Here "0" from FnChkApprv means direct update with no approval
                                ' step; any other value goes through the approval queue.
                                ArrChk = objuna.FnChkApprv(strUnqID, strMnuID)

                                objdal.ScrXmlSchema = _ScrXmlSchema
                                objdal.ScrXmlCaption = _ScrXmlCaption
                                StringXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                                objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                                TxnFlag = True

                                If ArrChk(0) = "0" Then
                                    '*Update the data as approval feature is not applicable
                                    StrLclRet = objdal.FnUpdMemSrcInc(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, "N", 1, strOPRTN, strLang)
                                    If Not StrLclRet(0) = "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                Else
                                    '*Check the approval feature is applicable 
                                    dsUnauth = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                    ' No pending entry exists, so the record is inserted and a new
                                    ' queue entry is created, using the same parent-first rule as
                                    ' the "-1" path.
                                    If dsUnauth(0) = "0" Then
                                        '*Insert into original table when record is not in unauth table,while update & delete
                                        StrLclRet = objdal.FnInsMemSrcInc(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strEditMode, strVoucAprvList, AuthDtl, AllowOverride, strOPRTN, strLang)
                                        If Not StrLclRet(0) = "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                        For i = 0 To dsinsert.Tables(0).Rows.Count - 1
                                            ' The lower-case column name still resolves, because
                                            ' DataRow lookup by column name ignores case when the
                                            ' name is unique.
                                            dsinsert.Tables(0).Rows(i).Item("grdrecstatus") = "U"
                                        Next
                                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsinsert)
                                        strscreenxml = objTheDll.FnDSToXML(dsRtn)
                                        If Not _ParentMnuId = "" Then
                                            StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId)
                                            If StrLclRet(0) = "0" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, ParentXML)
                                                If Not StrLclRet(0) = "-1" Then
                                                    StrCommitFld = "0"
                                                End If
                                                If StrLclRet(0) = "-1" Then
                                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                                    If Not StrLclRet(0) = "-1" Then
                                                        StrCommitFld = "0"
                                                    End If
                                                Else
                                                    StrCommitFld = "0"
                                                End If
                                            Else
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                                If Not StrLclRet(0) = "-1" Then
                                                    StrCommitFld = "0"
                                                End If
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strUsrID, strDtTime, strscreenxml)
                                            If Not StrLclRet(0) = "-1" Then
                                                StrCommitFld = "0"
                                            End If
                                        End If
                                    Else
                                        '* Insert into original table when its direct authorization.
                                        StrLclRet = objdal.FnInsMemSrcInc(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strEditMode, strVoucAprvList, AuthDtl, AllowOverride, strOPRTN, strLang)
                                        If Not StrLclRet(0) = "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                        For i = 0 To dsinsert.Tables(0).Rows.Count - 1
                                            dsinsert.Tables(0).Rows(i).Item("grdrecstatus") = "U"
                                        Next
                                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsinsert)
                                        strscreenxml = objTheDll.FnDSToXML(dsRtn)
                                        StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strscreenxml, strUsrID, strDtTime)
                                        If Not StrLclRet(0) = "-1" Then
                                            StrCommitFld = "0"
                                        End If
                                    End If
                                End If
                                ' For GC, the draft is deleted in the same transaction, so a
                                ' failed delete also undoes the save.
                                If strOPRTN = "GC" Then
                                    StrLclRet = objDraft.FnDeleteDraft(strUnqID, strPkid)
                                    If Not StrLclRet(0) = "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                End If
                                ' P001 is appended before the commit decision, so it appears even
                                ' when the transaction rolls back.
                                If strOPRTN = "MC" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"), "")
                                End If
                                If StrCommitFld = "-1" Then
                                    objDATxn.FuncCommitTransaction(strUnqID)
                                    TxnFlag = False
                                    Me.StrRet(0) = "-1"
                                Else
                                    objDATxn.FuncRollbackTransaction(strUnqID)
                                    TxnFlag = False
                                    Me.StrRet(0) = "0"
                                End If
                            Else
                                ' Validation failed outright: no transaction was opened, and E001
                                ' is appended without the validator's own message.
                                Me.StrRet(0) = "0"
                                StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                            End If
                        End If
                    Case "NF"

                        ' Stores the request as a new draft. StrRet is replaced by the draft
                        ' call's result, and that single code chooses both the message (P005 or
                        ' E001) and commit or rollback.
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strXML, strUsrID, strDtTime)
                        If Not StrRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        End If
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                    Case "GF"

                        ds = New DataSet
                        ' The draft key is read from dsobj, replacing the value taken from dsRtn
                        ' earlier.
                        strPkid = CStr(dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        ' Updates the existing draft with strXML from dsobj; the outcome is
                        ' handled the same way as for NF.
                        StrRet = objDraft.FnUpdateDraft(strUnqID, strPkid, StrDispFld, strXML, strUsrID, strDtTime)
                        If Not StrRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrRet(0) = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                        End If
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                    Case "A"

                        '*Approve the un auth record into auth records
                        Dim dsunauthrec, ddstotal, dsmain As New DataSet
                        Dim ARRAY() As String
                        Dim AuthUnAuth As String
                        Dim TotFnlRecCount As Integer = 1
                        Dim dsToRet As New DataSet
                        Dim RecMod As String = "N"
                        Dim ErrBuild As String
                        Dim i As Integer
                        Dim AuthStatus As String = "Y"

                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        '*Check the record is updated after Unauth rec
                        ARRAY = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)
                        Select Case ARRAY(0)
                            Case "1"
                                '* Updation will happened in main table from unatuh table
                                dsunauthrec = objTheDll.FnXMLToDS(ARRAY(1), "")
                                ' The first cell of the approval result holds the queued screen
                                ' XML. It is parsed and copied so that dsmain can receive extra
                                ' columns without changing dsToRet.
                                dsToRet = objTheDll.FnXMLToDS(CStr(dsunauthrec.Tables(0).Rows(0)(0)), "")
                                dsmain = dsToRet.Copy
                                ' Column 0 of each result table is skipped, and each remaining
                                ' column of row 0 is added to dsmain's CUS_tSrcofIncome as a
                                ' string column. For example, a table with columns 0 to 2 adds two
                                ' columns. A name already present in that table makes FnAssignToDS
                                ' throw, and the transaction is then rolled back in Finally.
                                For i = 0 To dsunauthrec.Tables.Count - 1
                                    For j = 1 To dsunauthrec.Tables(i).Columns.Count - 1
                                        Call FnAssignToDS(dsmain, dsunauthrec.Tables(i).Columns(j).ToString, dsunauthrec.Tables(i).Rows(0)(j))
                                    Next
                                Next
                                '*Update final table after deleteing the record from temp table
                                strXML = objTheDll.FnDSToXML(dsmain)
                                ' RecMod "N" and TotFnlRecCount 1 are the update flags used for
                                ' approval; the reject path passes "R" and 0.
                                StrLclRet = objdal.FnUpdMemSrcInc(strMnuID, strUnqID, strXML, strDtTime, strUsrID, RecMod, TotFnlRecCount, strOPRTN, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    StrCommitFld = "0"
                                End If
                                ' The queued entry is removed in the same transaction as the
                                ' main-table update, so a failure in either step rolls back both.
                                StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                                If Not StrLclRet(0) = "-1" Then
                                    StrCommitFld = "0"
                                End If
                                If StrCommitFld = "-1" Then
                                    ErrBuild = "P003"
                                Else
                                    ErrBuild = "E001"
                                End If
                            Case "2"
                                '* Updation will happen in unauth credential table
                                ErrBuild = "P014"
                            Case "3"
                                ErrBuild = "P007"
                                StrCommitFld = "0"
                            Case "4"
                                ErrBuild = "V040"
                                StrCommitFld = "0"
                            Case "5"
                                ErrBuild = "P008"
                                StrCommitFld = "0"
                        End Select
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            Me.StrRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            Me.StrRet(0) = "0"
                        End If
                        ' The message is appended after the commit decision, so ErrBuild reports
                        ' what the approval call returned, or E001 when a step failed.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, ErrBuild, "PROCESS", objTheDll.FNReadResource(ErrBuild, strLang, "MSG"), "")
                    Case "R"

                        '* Rejection will happen in two stages in original table &  unauth table
                        'insert the rejected record in unauth table
                        'update the record in original table
                        Dim RecMod As String = "R"
                        Dim TotFnlRecCount As Integer = 0
                        Dim AuthStatus As String = "N"
                        objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                        TxnFlag = True
                        'insert the new record in unauth table
                        StringXml = objTheDll.FnDSToXML(dsRtn)
                        StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                        If Not StrLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        'update the record in main table
                        StrLclRet = objdal.FnUpdMemSrcInc(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, RecMod, TotFnlRecCount, strOPRTN, strLang)
                        If Not StrLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                        'end the transaction on commit command
                        If StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                End Select
                ' Runs for every tag; slot 1 always reflects dsRtn as it stands after the branch.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                Return StrRet

            Catch ex As Exception
                'Throw exception to remote object which calls this method
                Throw
            Finally

                'Clossing connection with TheProcess database
                If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strUnqID)

                objDATxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Returns list items as XML. The request is parsed into the shared ds field so that
        ''' FnAssgnEvToStr sets strUnqID, and then objsys is initialized and queried with two empty
        ''' collections. No connection is opened in this method.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim ColConstantList As New Collection
            Dim ColItemList As New Collection
            Dim strRes As String
            Dim dsTmp As New DataSet

            Try
                '****Common code needes to be called to assign the XML object model variable to string variables 
                'and DataSet as part of object model Array value
                FnAssgnEvToStr(strxml, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                Select Case strPurpose
                    Case "BSOPR"
                    Case "CY"
                End Select


                objsys.FuncInitComp()
                '*Call the function in the sys obj
                dsTmp = objsys.FnRtnListItem(strUnqID, strPurpose, ColConstantList, ColItemList)
                strRes = objTheDll.FnDSToXML(dsTmp)
                Return strRes
            Catch ex As Exception
                'Throw exception to remote object which calls this method
                Throw

            Finally
                ' Clears only the local reference; the XML string has already been built from
                ' dsTmp.
                dsTmp = Nothing

            End Try

        End Function

        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Dim ret() As String
            Return ret
        End Function

        ''' <summary>
        ''' Deletes a record. The transaction is opened before the tag is checked, so for a tag
        ''' other than "D" TxnFlag is still True and the Finally block rolls back before closing the
        ''' connection. The return type is Object, but the value is the StrRet array.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False) As Object
            Try
                Me.StrRet(0) = "-1"
                StrCommitFld = "-1"

                FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
                strTblName = dsRtn.Tables("CUS_tSrcofIncome").TableName
                StrDispFld = CStr(dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("DCusId"))
                StrBrid = CStr(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID"))
                StrCusId = CStr(dsRtn.Tables("CUS_tSrcofIncome").Rows(0).Item("CusId"))
                strScrMVal = StrBrid & "|" & StrCusId
                strPkid = CStr(dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"))
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId

                '*** Open DB connection using common component
                objDATxn.FuncCreateConnection(strUnqID, strConn)
                objDATxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.RepeatableRead)
                TxnFlag = True

                Select Case strOPRTN
                    Case "D"
                        '*Set values to BL object
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        ' A validation result of "-1" deletes directly. Any other result runs
                        ' FnSrcIncseditChk, and only "-1" from that check allows the same delete
                        ' sequence.
                        StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                        If StrLclRet(0) = "-1" Then   '*If Validn is Ok
                            ' Delete the unauthorized records if exists
                            ' Call method to delete unauth tble record
                            ' Check TTstreamer data type for operation perform status ie. '-1' for success & '0' for failue
                            ' If delete UNATH rec is fail then assign both sta to '0'
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If Not StrLclRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then   'Record has to be deleted from orginal table.
                                StrLclRet = objdal.FnDelSrcInc(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    StrCommitFld = "0"
                                End If
                                If StrLclRet(0) = "-1" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    ' A failed main-table delete is forced to "0" so that the
                                    ' commit check below rolls back whatever code the DAL
                                    ' returned, and the DAL's message becomes StrErrMsg.
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else    'If Validn is !ok
                            ' Only slot 0 is overwritten here; slot 1 still holds the validator's
                            ' output until the reply is built. A result other than "-1" is
                            ' returned to the caller unchanged as the status.
                            StrLclRet(0) = objdal.FnSrcIncseditChk(strUnqID, StrBrid, StrCusId)
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                                If Not StrLclRet(0) = "-1" Then
                                    StrCommitFld = "0"
                                End If
                                If StrLclRet(0) = "-1" Then   'Record has to be deleted from orginal table.
                                    StrLclRet = objdal.FnDelSrcInc(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                    If Not StrLclRet(0) = "-1" Then
                                        StrCommitFld = "0"
                                    End If
                                    If StrLclRet(0) = "-1" Then
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(Me.StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                        StrLclRet(1) = StrErrMsg
                                    Else
                                        StrErrMsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If
                                End If
                            End If
                        End If
                        ' The commit decision reads StrLclRet(0) rather than StrCommitFld. Every
                        ' failing step above leaves StrLclRet(0) different from "-1", so the
                        ' result is the same.
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                End Select

                ' The reply is always rebuilt from dsRtn, replacing any message stored in slot 1
                ' above.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                StrRet(0) = StrLclRet(0)
                Return StrRet

            Catch ex As Exception
                'Throw exception to remote object which calls this method
                Throw

            Finally
                'Clossing connection with WELNONO database
                If TxnFlag = True Then objDATxn.FuncRollbackTransaction(strUnqID)

                objDATxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#Region "Helper functions"
        ''' <summary>
        ''' Prepares the initial screen without a connection. The input is parsed twice, once
        ''' against the schema into ColnEntVar and once into dsXML to reach the event values, and
        ''' evBrId is copied into TBLCONTROL.OprBrID. When no exception occurs, slot 0 is always
        ''' "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                ' This local ds hides the field of the same name, so the shared ds field is left
                ' unchanged.
                Dim ds As New DataSet
                Dim dsXML As New DataSet
                Dim arr(2) As String
                ds.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                objXMLMsg.FuncGetXMLString(strxml, dsXML, ds, StrErrMsg)
                ds.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = dsXML.Tables(0).Rows(0).Item("evBrId")
                arr(0) = "-1"
                arr(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, StrErrMsg)
                Return arr
            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Reads row 0 of the first table of the event data and sets every shared request field
        ''' from it. The event columns evScrId, evUsrId, evOprtnTag, evMnuId, evDateTime, evBrId and
        ''' evUsrBrwLang must all be present. Example key: evUsrId "U1", evScrId "S7" and evDateTime
        ''' "10 30 00" give "U1S710 30 00", and after spaces are removed, "U1S7103000".
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                Dim dsTmp As New DataSet
                objXMLMsg.FuncGetXMLString(strXML, dsTmp, DS, StrErrMsg)
                strScrID = CStr(dsTmp.Tables(0).Rows(0).Item("evScrId"))
                strUsrID = CStr(dsTmp.Tables(0).Rows(0).Item("evUsrId"))
                strOPRTN = CStr(dsTmp.Tables(0).Rows(0).Item("evOprtnTag"))
                strMnuID = CStr(dsTmp.Tables(0).Rows(0).Item("evMnuId"))
                strDtTime = CStr(dsTmp.Tables(0).Rows(0).Item("evDateTime"))
                StrOprBrId = CStr(dsTmp.Tables(0).Rows(0).Item("evBrId"))
                strUnqID = strUsrID & strScrID & strDtTime
                strUnqID = Replace(strUnqID, " ", "")
                strLang = CStr(dsTmp.Tables(0).Rows(0).Item("evUsrBrwLang"))
                ' The connection string is read fresh from configuration on each call, and
                ' FuncCreateConnection uses it later.
                strConn = objBConfg.GetCnStr
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds a string column named ItmName to CUS_tSrcofIncome and writes ItmVal into it for
        ''' each row. Calling it twice with the same name throws, because the column already exists,
        ''' and the exception is rethrown to the approval path.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                Dim i As Integer

                DSet.Tables("CUS_tSrcofIncome").Columns.Add(ItmName, Type.GetType("System.String"))
                For i = 0 To DSet.Tables(0).Rows.Count - 1
                    DSet.Tables("CUS_tSrcofIncome").Rows(i).Item(ItmName) = ItmVal.ToString()
                Next
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Property Declaration"
        Property ParentScrId() As String
            Get
                'Return the ParentScrId
                ParentScrId = _ParentScrId

            End Get
            Set(ByVal Value As String)
                'Assign the ParentScrId
                _ParentScrId = Value
            End Set
        End Property

        ''' <summary>
        ''' When set, the save path checks this menu's approval-queue entry and may queue ParentXML
        ''' under it before queuing this screen's own entry.
        ''' </summary>
        Property ParentMnuId() As String
            Get
                'Return the ParentMnuId
                ParentMnuId = _ParentMnuId

            End Get
            Set(ByVal Value As String)
                'Assign the ParentMnuId
                _ParentMnuId = Value

            End Set
        End Property
        ''' <summary>
        ''' The screen XML queued under ParentMnuId when the parent has no pending entry.
        ''' </summary>
        Property ParentXML() As String
            Get
                'Return the ParentXML
                ParentXML = _ParentXML

            End Get
            Set(ByVal Value As String)
                'Assign the ParentXML
                _ParentXML = Value

            End Set
        End Property
        ''' <summary>
        ''' Passed to FuncGetXMLString when requests are parsed, and copied onto objbl and objdal
        ''' before validation and writes.
        ''' </summary>
        Property ScrXmlSchema() As String
            Get
                'Return the ScrXmlSchema
                ScrXmlSchema = _ScrXmlSchema

            End Get
            Set(ByVal Value As String)
                'Assign the ScrXmlSchema
                _ScrXmlSchema = Value

            End Set
        End Property
        ''' <summary>
        ''' Copied onto objbl and objdal together with ScrXmlSchema before validation and writes.
        ''' </summary>
        Property ScrXmlCaption() As String
            Get
                'Return the ScrXmlCaption
                ScrXmlCaption = _ScrXmlCaption

            End Get
            Set(ByVal Value As String)
                'Assign the ScrXmlCaption
                _ScrXmlCaption = Value

            End Set
        End Property

#End Region
    End Class
End Namespace
