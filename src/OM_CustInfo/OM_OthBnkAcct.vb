Imports System.Data
Imports System.Data.SqlClient


Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.CBS_Config

Imports WELNONO.DAL_CustInfo
Imports WELNONO.BL_CustInfo
Imports WELNONO.WELNONOGEN

Namespace OM_CustInfo
''' <summary>
''' Each public method takes one screen request as XML and reads its envelope into the fields below
''' through FnAssgnEvToStr. It then parses the screen body into dsRtn and branches on the operation
''' tag in strOPRTN. Replies are a string array: the first element is a status code and the second
''' is the screen XML rebuilt from dsRtn, together with the messages gathered in StrErrMsg. Request
''' values live in fields, so each call overwrites what the previous call on the same instance left
''' there.
''' </summary>
Public Class OM_OthBnkAcct
#Region " Variable Declarations "

    ''' <summary>
    ''' Return value of the public methods. An upper bound of 2 gives three slots, but only two are
    ''' used: index 0 is the status code and index 1 the reply XML. Most branches set "-1" when they
    ''' complete and "0" when they fail.
    ''' </summary>
    Private StrRet(2) As String
    ''' <summary>
    ''' Receives the results of the validation, data-access and unauthorized-queue calls. Index 0 is
    ''' the only element tested; index 1 carries their message or XML text.
    ''' </summary>
    Private StrLclRet(2) As String


    ''' <summary>
    ''' Screen XML serialised from dsRtn in FnSetToDB. It is stored by the draft and
    ''' unauthorized-queue inserts, and the approval branch rebuilds it from the merged data set.
    ''' </summary>
    Dim strXML As String
    Dim strScrID As String
    Dim strUsrID As String
    ''' <summary>
    ''' Operation tag read from evOprtnTag. It picks the Case in every public method: "N", "M", "G",
    ''' "U", "V" and "H" in FnFetchFrmDB; "NC", "GC", "MC", "NF", "GF", "A" and "R" in FnSetToDB;
    ''' "D" in FnDeleteFrmDB.
    ''' </summary>
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim StringXml As String
    ''' <summary>
    ''' Record key for the unauthorized-queue and draft calls, built as branch id and customer id
    ''' joined by a pipe. For example, "001" and "C42" give "001|C42".
    ''' </summary>
    Dim strScrMVal As String
    Dim strTblName As String
    Dim strConn As String
    ''' <summary>
    ''' Identifies this request's connection and transaction inside objDATxn. It is set by
    ''' FnAssgnEvToStr and must exist before any objDATxn call, because every open, begin, commit,
    ''' rollback and close is looked up by it.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' HDU_PK_ID from TBLCONTROLDEF. It is the draft key for "G", "GF" and "GC", the
    ''' unauthorized-entry key for "U" and the history key for "H"; "U" refuses the value "-1".
    ''' </summary>
    Dim strPkid As String
    Dim strDtTime As String


    Dim strscreenxml As String

    ''' <summary>
    ''' Environment collections filled by FuncGetXMLString and written back by FuncSetXMLString.
    ''' Values changed through FnChngEntColValues therefore travel into the reply XML.
    ''' </summary>
    Private ColnEntVar() As Collection
    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

    ''' <summary>
    ''' Message list for the reply. It starts as an empty ERRMSG element when the instance is
    ''' created, and each FuncAppendMessage result is stored back into it. Some branches replace it
    ''' outright with message text returned from a lower layer.
    ''' </summary>
    Private StrErrMsg As String = "<ERRMSG></ERRMSG>"
    ''' <summary>
    ''' Data set passed as the data argument of the envelope parse in FnAssgnEvToStr. "V" and "H"
    ''' serialise it for validation, and "GF" reads the draft key from it.
    ''' </summary>
    Dim dsobj As New DataSet
    Dim ds As New DataSet
    Dim dssel As New DataSet
    Dim dsun As New DataSet
    ''' <summary>
    ''' True between FuncBeginTransaction and the matching commit or rollback. The Finally blocks
    ''' roll back when it is still set, which covers exceptions and any path that never ends the
    ''' transaction.
    ''' </summary>
    Private TxnFlag As Boolean
    Private StrBrid As String
    Private StrCusId As String
    Private strLang As String
    Private strbusnsdt As String
    Private _ParentMnuId As String
    Private _ParentScrId As String
    Private _ParentXML As String
    Private StrOprBrId As String
    Private StrDispFld As String
    Dim dsStat As New DataSet
    Dim StrRetLcl(2) As String
    Dim Ret(2) As String
    Dim dsDesc As New DataSet
    ''' <summary>
    ''' Commit decision for the current transaction. It starts as "-1", and any step whose result is
    ''' not "-1" sets it to "0", so one failed step rolls back every write made in the same
    ''' transaction.
    ''' </summary>
    Private StrCommitFld As String
    Dim dsRtn As New DataSet
    Dim StrEdit As String

#End Region

#Region "Object Decleration"

    Dim objTheDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDraft As New DAL_Draft
    Dim objXMLMsg As New clsXMLMessage
    Dim objSeqGen As New DAComCon_SeqCreator
    Dim objuna As New TTUnAuthorized
    Dim objdal As New DAL_OthBnkAcct
    Dim objBSGen As New clsWELNONOGEN
    Dim objBConfg As New CBS_Config
    ''' <summary>
    ''' Holds the connection and transaction for each request under strUnqID. Every public method
    ''' that opens a connection through it closes it again in Finally.
    ''' </summary>
    Dim objDATxn As New DAComCon
    Dim objbl As New BL_OthBnkAcct
    Dim objadd As New DAL_Address
    Dim objsys As New DAL_WELNONO.clsWELNONO

#End Region

#Region "DB Functions"

    ''' <summary>
    ''' Loads a record into the screen for the read-style tags and returns the status with the
    ''' screen XML. Every path without an exception reaches exitfunction, where index 1 is rebuilt
    ''' from dsRtn. Any XML placed in StrRet(1) earlier is therefore replaced there.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try

            ' Has to run first, because it sets strUnqID, strOPRTN, the language, the business
            ' date and the operating branch that the rest of the method reads.
            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            strTblName = dsRtn.Tables("CUS_tOthBnkAcct").TableName

            ' Key values come from the first row only. The screen XML must therefore carry a row
            ' in CUS_tOthBnkAcct, CUS_tCusMst and TBLCONTROLDEF, or an exception reaches the
            ' caller.
            StrDispFld = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")
            StrBrid = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
            StrCusId = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("CusId")
            strScrMVal = StrBrid & "|" & StrCusId
            strPkid = Me.dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            ' The envelope's business date and operating branch overwrite whatever the screen
            ' sent. XMLStr is then rebuilt, so the "N"/"M" validation sees these values.
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId
            XMLStr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

            ' Opens the connection registered under strUnqID; the Finally block closes it on every
            ' exit path.
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            ' No Case Else: any other tag skips straight to the common exit with dsRtn as parsed.
            Select Case strOPRTN

                Case "N", "M"

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' The validation result chooses the path. "-1" fills the display names from
                    ' the database and returns "-1"; "1" looks for a pending unauthorized entry;
                    ' any other value returns "0" with the validator's own message text.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        ' Display-name fill: the lookup's BrName and CustomerName columns are
                        ' renamed to DBrId and DCusId, the columns are added to dsRtn if the
                        ' screen lacked them, and first-row values are copied across. A lookup
                        ' that does not return "-1" leaves the screen values unchanged.
                        Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                        If Ret(0) = "-1" Then
                            dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                            dsDesc.Tables(0).TableName = "CUS_tOthBnkAcct"
                            dsDesc.Tables("CUS_tOthBnkAcct").Columns("BrName").ColumnName = "DBrId"
                            dsDesc.Tables("CUS_tOthBnkAcct").Columns("CustomerName").ColumnName = "DCusId"

                            If dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") = False Then
                                dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")

                            End If

                            If dsRtn.Tables("CUS_tOthBnkAcct").Columns.Contains("DCusId") = False Then
                                dsRtn.Tables("CUS_tOthBnkAcct").Columns.Add("DCusId")
                            End If

                            Me.dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DBrId")
                            Me.dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")
                        End If

                        StrRet(0) = "-1"
                        GoTo exitfunction
                    ElseIf StrLclRet(0) = "1" Then
                        Dim dsUnAuth As New DataSet
                        ' The pending-entry lookup's index 0 drives the next step. "6" is treated
                        ' as a deleted entry; any other value except "0" means a pending entry
                        ' whose XML replaces dsRtn; "0" means nothing is pending, so the stored
                        ' record is read. StrRet keeps this result, so the caller receives "6" or
                        ' the pending code itself.
                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                        If StrRet(0) = "6" Then 'DELETED RECORD

                            ' Same display-name fill as in the "-1" branch, done before the P009
                            ' message is appended.
                            Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                            If Ret(0) = "-1" Then
                                dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tOthBnkAcct"
                                dsDesc.Tables("CUS_tOthBnkAcct").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tOthBnkAcct").Columns("CustomerName").ColumnName = "DCusId"

                                If dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") = False Then
                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")

                                End If

                                If dsRtn.Tables("CUS_tOthBnkAcct").Columns.Contains("DCusId") = False Then
                                    dsRtn.Tables("CUS_tOthBnkAcct").Columns.Add("DCusId")
                                End If

                                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DBrId")
                                dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")
                            End If


                            ' P009 is appended to the message list; index 0 stays "6".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objTheDll.FNReadResource("P009", strLang, "MSG"), "")


                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)

                        ElseIf StrRet(0) <> "0" Then

                            ' The lookup reply is a one-cell table whose value is a complete
                            ' screen XML. That XML becomes the new dsRtn, replacing what the
                            ' caller sent.
                            dsun = objTheDll.FnXMLToDS(StrRet(1), "")
                            dsRtn = objTheDll.FnXMLToDS(dsun.Tables(0).Rows(0)(0), "")
                            If dsRtn.Tables(0).Rows.Count > 0 Then
                                ' Record-status entries are set only when the pending XML has a
                                ' row in its first table. The last flags are "N","N" here and
                                ' "Y","N" in the stored-record branch below.
                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")

                                If strOPRTN = "M" Then
                                    ' For "M" only: the stored record's modified status, modifier
                                    ' and modified date are written into the environment
                                    ' collections so they reach the reply.
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)

                                    If StrRetLcl(0) = "-1" Then

                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")

                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))


                                    End If
                                End If

                                ' Display names are filled even when the pending XML's first table
                                ' is empty, as long as the lookup succeeds.
                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tOthBnkAcct"
                                    dsDesc.Tables("CUS_tOthBnkAcct").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tOthBnkAcct").Columns("CustomerName").ColumnName = "DCusId"

                                    If dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") = False Then
                                        dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")

                                    End If

                                    If dsRtn.Tables("CUS_tOthBnkAcct").Columns.Contains("DCusId") = False Then
                                        dsRtn.Tables("CUS_tOthBnkAcct").Columns.Add("DCusId")
                                    End If

                                    dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DBrId")
                                    dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")

                                End If

                            End If

                            GoTo exitfunction

                        Else

                            Dim StrGetData As String()
                            ' Reads the stored record. On "-1", the first table is renamed ITEMDET
                            ' and stored in attribute form in Address_GrdXml of SAM_tAddDetl, so
                            ' the address grid travels inside the screen XML.
                            StrGetData = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)

                            If StrGetData(0) = "-1" Then

                                dssel = objTheDll.FnXMLToDS(StrGetData(1), "")
                                dssel.Tables(0).TableName = "ITEMDET"
                                dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)

                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt

                                objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")

                                If strOPRTN = "M" Then
                                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)

                                    If StrRetLcl(0) = "-1" Then

                                        dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")

                                        objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                        objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))


                                    End If
                                End If

                                ' Same display-name fill as above; it is the last step before the
                                ' "-1" status.
                                Ret = objdal.FnGetDescFld(strUnqID, StrBrid, StrCusId)
                                If Ret(0) = "-1" Then
                                    dsDesc = objTheDll.FnXMLToDS(Ret(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tOthBnkAcct"
                                    dsDesc.Tables("CUS_tOthBnkAcct").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tOthBnkAcct").Columns("CustomerName").ColumnName = "DCusId"

                                    If dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") = False Then
                                        dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")

                                    End If

                                    If dsRtn.Tables("CUS_tOthBnkAcct").Columns.Contains("DCusId") = False Then
                                        dsRtn.Tables("CUS_tOthBnkAcct").Columns.Add("DCusId")
                                    End If

                                    dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DBrId")
                                    dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")

                                End If

                                StrRet(0) = "-1"
                                GoTo exitfunction
                            End If
                            ' Reached only when the stored read did not return "-1": status "0"
                            ' with message V017.
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                        GoTo exitfunction

                    End If

                    ' Any validation result other than "-1" or "1" ends here, with the validator's
                    ' index 1 used as the whole message list.
                    StrRet(0) = "0"
                    StrErrMsg = StrLclRet(1)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
                    GoTo exitfunction

                ' Draft load. A non-empty HDU_PK_ID fetches the draft; an empty key is not treated
                ' as an error and returns "-1" with the screen as sent.
                Case "G"

                    '//----> Retrieves the draft if PK_ID in the XML has a value <----
                    Dim dsDraft As New DataSet

                    strPkid = Me.dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    If strPkid <> "" Then
                        Dim StrDraftValues As String()
                        StrDraftValues = objDraft.FnGetDraft(strUnqID, strPkid)
                        If StrDraftValues(0) = "-1" Then
                            dsDraft = objTheDll.FnXMLToDS(StrDraftValues(1), "")
                            ' The draft row's first cell holds a complete screen XML, which
                            ' replaces dsRtn. HDU_PK_ID is written back afterwards, so the reply
                            ' still carries the key that was requested.
                            Me.dsRtn = objTheDll.FnXMLToDS(dsDraft.Tables(0).Rows(0).Item(0), "")
                            Me.dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPkid
                            ' The integer -1 becomes the string "-1" when stored in the String
                            ' array.
                            StrRet(0) = -1
                        Else
                            StrRet(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                    Else
                        StrRet(0) = -1
                    End If

                    GoTo exitfunction
                Case "U"

                    ' A key of "-1" is refused with V017 before any lookup.
                    If strPkid = "-1" Then

                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        GoTo exitfunction
                    Else

                        Dim dsun As New DataSet
                        Dim UnAuth As String()
                        ' The pending entry is fetched by its key rather than by branch and
                        ' customer. Success replaces dsRtn and refreshes the status fields from
                        ' the stored record, then returns "-1"; a failed fetch returns "0" with
                        ' V017.
                        UnAuth = objuna.FnGETUnAuth(strUnqID, strPkid)
                        If UnAuth(0) = "-1" Then
                            dsun = objTheDll.FnXMLToDS(UnAuth(1), "")
                            Me.dsRtn = objTheDll.FnXMLToDS(CType(dsun.Tables(0).Rows(0)(0), String), "")

                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")

                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)

                            If StrRetLcl(0) = "-1" Then

                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")

                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))


                            End If
                            StrRet(0) = "-1"
                            GoTo exitfunction
                        End If
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRet(0) = "0"
                        GoTo exitfunction
                    End If
                ' Uses the envelope data set dsobj for validation, with the outcome reversed from
                ' "N"/"M": a "-1" result is reported as V017 with "0", and any other result reads
                ' the stored record.
                Case "V"
                    ' These locals shadow the fields of the same name, so the dssel field is not
                    ' touched in this branch.
                    Dim dssel As New DataSet
                    Dim dtItmGrd As New DataTable

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))

                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "PROCESS", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        StrRet(0) = "0"
                        GoTo exitfunction
                    Else
                        Dim StrGetData As String()
                        StrGetData = objdal.Fngetdata(strUnqID, StrBrid, StrCusId)

                        If StrGetData(0) = "-1" Then
                            dssel = objTheDll.FnXMLToDS(StrGetData(1), "")
                            dssel.Tables(0).TableName = "ITEMDET"
                            dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dssel)
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt

                            objsys.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")

                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrid, StrCusId)
                            If StrRetLcl(0) = "-1" Then

                                dsStat = objTheDll.FnXMLToDS(StrRetLcl(1), "")

                                objBSGen.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsStat.Tables(0).Rows(0).Item("SendToEdit"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsStat.Tables(0).Rows(0).Item("LstModBy"))
                                objBSGen.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsStat.Tables(0).Rows(0).Item("LstModDt"))

                            End If

                            StrRet(0) = "-1"
                        Else
                            ' When the stored read does not return "-1", P019 is appended but the
                            ' status stays "-1".
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objTheDll.FNReadResource("P019", strLang, "MSG"), "")
                            StrRet(0) = "-1"
                        End If
                        GoTo exitfunction
                    End If

                ' History view. Validation must return exactly "1"; otherwise its message text
                ' becomes the message list. The history lookup is keyed by strPkid.
                Case "H"

                    Dim ds As New DataSet
                    Dim dtItmGrd As New DataTable

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    StrLclRet = objbl.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsobj, StrErrMsg))

                    ' The default status is "0"; only a loaded history changes it to "-1".
                    StrRet(0) = "0"
                    If StrLclRet(0) <> "1" Then
                        StrErrMsg = StrLclRet(1)
                    Else

                        Dim StrTranAcck As String()
                        StrTranAcck = objdal.FnGetHist(strUnqID, strPkid)

                        ' This lookup signals success with "1" rather than "-1". The rows are
                        ' shown in the same ITEMDET address grid slot used for stored data.
                        If StrTranAcck(0) = "1" Then
                            ds = objTheDll.FnXMLToDS(StrTranAcck(1), "")
                            ds.Tables(0).TableName = "ITEMDET"
                            dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(ds)
                            StrRet(0) = -1

                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objTheDll.FNReadResource("V017", strLang, "MSG"), "")
                        End If
                    End If
            End Select

' Common exit. Index 1 is always rebuilt here from dsRtn and StrErrMsg, so the reply carries any
' replaced dsRtn and every appended message.
exitfunction:
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            Return StrRet

        Catch ex As Exception
            ' Rethrows with the original stack; the Finally block still closes the connection.
            Throw
        Finally
            objDATxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

    ''' <summary>
    ''' Handles the writing tags: "NC", "GC" and "MC" commit the screen; "NF" and "GF" save drafts;
    ''' "A" approves and "R" rejects. Each write branch opens one ReadCommitted transaction and
    ''' commits only if StrCommitFld is still "-1". Finally rolls back if TxnFlag is still set.
    ''' </summary>
    Public Function FnSetToDB(ByVal XMLStr As String, ByVal AllowOverride As String) As String()

        Try

            ' These two flags are passed unchanged to FnInsMemAsset in the "-1" validation path.
            Dim blnonce As String = "N"
            Dim blncomtdcheck As String = "Y"
            Dim dsGrd As New DataSet
            Dim StrChkFrmUnAuth(2) As String
            Dim UnAuthFrmDeail(2) As String
            Dim strGrdXML As String
            Dim StrXMLstr As String
            Dim inttotrowcount As Integer
            Dim intAllowOverridecount As Integer
            Dim strEditFlg As String
            Dim strCommitChk As String


            ' Reset on every call, so a failure left by an earlier call on this instance does not
            ' force a rollback now.
            StrCommitFld = "-1"
            StrRet(0) = "-1"

            Call FnAssgnEvToStr(XMLStr, ColnEntVar, dsobj)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)

            strTblName = dsRtn.Tables("CUS_tOthBnkAcct").TableName
            StrDispFld = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")
            StrBrid = CType(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID"), String)
            StrCusId = CType(dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("CusId"), String)

            strScrMVal = StrBrid & "|" & StrCusId

            strPkid = Me.dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt
            dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = StrOprBrId
            ' Serialised after the business date and branch are set. The draft branches store
            ' exactly this text.
            strXML = objTheDll.FnDSToXML(dsRtn)
            objDATxn.FuncCreateConnection(strUnqID, strConn)

            Select Case strOPRTN

                Case "NC", "GC", "MC"
                    strEditFlg = "N"
                    strCommitChk = "Y"
                    intAllowOverridecount = 0

                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' As in FnFetchFrmDB, "-1" and "1" take different write paths. Any other value
                    ' ends with E001 and "0" without opening a transaction.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, XMLStr)

                    If StrLclRet(0) = "-1" Then
                        ' The grid XML is parsed and written back in attribute form before the
                        ' screen is serialised, so the data layer receives the normalised grid.
                        strGrdXML = dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml")

                        dsGrd = objTheDll.FnXMLToDS(strGrdXML, "")

                        dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrd)

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        objdal.ScrXmlCaption = _ScrXmlCaption
                        StrXMLstr = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)


                        objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                        TxnFlag = True

                        ' First write of the "-1" path. On "-1" its returned text becomes the
                        ' message list; any other result marks the transaction for rollback.
                        StrLclRet = objdal.FnInsMemAsset(strUnqID, strMnuID, StrXMLstr, strDtTime, strUsrID, blnonce, blncomtdcheck, intAllowOverridecount, AllowOverride, strOPRTN, strLang)

                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = StrLclRet(1)
                        End If
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"

                        End If


                        ' Every grid row is marked "U" in the copy kept for the unauthorized
                        ' queue; the write above used the unmarked grid. With no rows the loop
                        ' does nothing, but a grid XML with no table throws.
                        For inttotrowcount = 0 To dsGrd.Tables(0).Rows.Count - 1
                            dsGrd.Tables(0).Rows(inttotrowcount).Item("GrdRecStatus") = "U"

                        Next

                        dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrd)
                        strXML = objTheDll.FnDSToXML(dsRtn)

                        ' Approval setting for this menu. Index 0 is compared as a number here: a
                        ' non-zero value queues the record in the unauthorized store, and zero
                        ' skips queueing.
                        UnAuthFrmDeail = objuna.FnChkApprv(strUnqID, strMnuID)


                        If UnAuthFrmDeail(0) <> 0 Then
                            ' With a parent menu set, the parent entry is inserted with ParentXML
                            ' only when the parent lookup returns "0", and this screen's entry
                            ' follows only if that insert succeeded. If the parent already has an
                            ' entry, only this screen's entry is inserted.
                            If _ParentMnuId <> "" Then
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

                        ' The commit or rollback decides index 0. StrErrMsg keeps whatever text
                        ' the first write returned.
                        If Me.StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"

                        Else
                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"

                        End If

                    ElseIf (StrLclRet(0) = "1") Then
                        ' "1" path. An approval setting of "0" updates the stored record directly
                        ' with FnUpdMemAsset. Otherwise the record is written and the unauthorized
                        ' entry is either inserted or replaced.
                        strGrdXML = dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml")
                        dsGrd = objTheDll.FnXMLToDS(strGrdXML, "")

                        UnAuthFrmDeail = objuna.FnChkApprv(strUnqID, strMnuID)

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        objdal.ScrXmlCaption = _ScrXmlCaption
                        StringXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)


                        objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                        TxnFlag = True

                        If UnAuthFrmDeail(0) = "0" Then

                            ' Argument order here is menu id before strUnqID, the reverse of
                            ' FnInsMemAsset.
                            StrLclRet = objdal.FnUpdMemAsset(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, "N", 1, strOPRTN, strLang)


                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                        Else

                            ' "0" from this lookup means no entry is pending for the key.
                            ' FnInsMemAsset then runs and a new entry is queued under the same
                            ' parent rules as above. Any other result also writes with
                            ' FnInsMemAsset, but replaces the pending entry through
                            ' FnUpdateUnAuth.
                            StrChkFrmUnAuth = objuna.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)
                            If StrChkFrmUnAuth(0) = "0" Then

                                StrLclRet = objdal.FnInsMemAsset(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strEditFlg, strCommitChk, intAllowOverridecount, AllowOverride, strOPRTN, strLang)

                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                For inttotrowcount = 0 To dsGrd.Tables(0).Rows.Count - 1
                                    ' The column is named "grdrecstatus" here and "GrdRecStatus"
                                    ' above. DataColumnCollection lookup by name falls back to a
                                    ' case-insensitive match, so both reach the same column.
                                    dsGrd.Tables(0).Rows(inttotrowcount).Item("grdrecstatus") = "U"

                                Next
                                dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrd)

                                strscreenxml = objTheDll.FnDSToXML(dsRtn)

                                If _ParentMnuId <> "" Then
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

                                StrLclRet = objdal.FnInsMemAsset(strUnqID, strMnuID, StringXml, strDtTime, strUsrID, strEditFlg, strCommitChk, intAllowOverridecount, AllowOverride, strOPRTN, strLang)

                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                For inttotrowcount = 0 To dsGrd.Tables(0).Rows.Count - 1
                                    dsGrd.Tables(0).Rows(inttotrowcount).Item("grdrecstatus") = "U"

                                Next
                                Me.dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTheDll.FnXMLInAttrFrmt(dsGrd)


                                strscreenxml = objTheDll.FnDSToXML(dsRtn)

                                ' Replaces the existing pending entry's XML with the screen that
                                ' has its grid marked "U".
                                StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strscreenxml, strUsrID, strDtTime)

                                If StrLclRet(0) <> "-1" Then

                                    StrCommitFld = "0"
                                End If

                            End If
                        End If

                        ' GC only: the draft the screen came from is deleted inside the same
                        ' transaction, so a failed delete also rolls back the record write. This
                        ' runs only in the "1" validation path.
                        If strOPRTN = "GC" Then

                            StrLclRet = objDraft.FnDeleteDraft(strUnqID, strPkid)

                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                        End If

                        ' MC appends P001 before the commit decision, so the message is sent even
                        ' when the transaction rolls back.
                        If strOPRTN = "MC" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objTheDll.FNReadResource("P001", strLang, "MSG"), "")
                        End If

                        If Me.StrCommitFld = "-1" Then
                            objDATxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "-1"

                        Else

                            objDATxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If

                    Else

                        StrRet(0) = "0"
                        ' Validation returned neither "-1" nor "1".
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")

                    End If

                ' Saves the screen XML as a new draft under strScrMVal, returning P005 with "-1"
                ' on success and E001 with "0" otherwise.
                Case "NF"
                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    TxnFlag = True

                    StrRet = objDraft.FnInsertDraft(strUnqID, strMnuID, strScrMVal, StrOprBrId, StrDispFld, strXML, strUsrID, strDtTime)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                    End If

                    If Me.StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                Case "GF"

                    ds = New DataSet

                    ' The draft key is read from dsobj, the data set filled by FnAssgnEvToStr,
                    ' rather than from dsRtn.
                    strPkid = Me.dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    TxnFlag = True

                    ' Overwrites the draft identified by strPkid with the current XML; the outcome
                    ' and messages match "NF".
                    StrRet = objDraft.FnUpdateDraft(strUnqID, strPkid, StrDispFld, strXML, strUsrID, strDtTime)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrRet(0) = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objTheDll.FNReadResource("P005", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
                    End If

                    If Me.StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If

                ' Approval. An FnApprove result of "1" carries the pending data and leads to the
                ' stored-record update and removal of the entry. "2" only sets P014 and commits.
                ' "3", "4" and "5" roll back with P007, V040 and P008.
                Case "A"


                    Dim dsApprove As New DataSet
                    Dim StrAppFetchRegRecs As String()
                    Dim dsfetch As New DataSet
                    Dim dsUpdateauth As New DataSet
                    Dim dsFetchNoOfRecs As New DataSet
                    Dim strAuth As String = "N"
                    Dim intErrFlg As Integer = 1
                    Dim strErr As String
                    Dim StrDelint As String = "Y"


                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    TxnFlag = True

                    StrAppFetchRegRecs = objuna.FnApprove(strUnqID, strMnuID, strScrMVal, StrOprBrId, strUsrID, strDtTime)

                    If StrAppFetchRegRecs(0) = "1" Then

                        dsApprove = objTheDll.FnXMLToDS(StrAppFetchRegRecs(1), "")
                        ' The first cell of the first table is the pending screen XML. It is
                        ' copied so columns can be added without changing the parsed form.
                        dsfetch = objTheDll.FnXMLToDS(dsApprove.Tables(0).Rows(0)(0), "")

                        dsUpdateauth = dsfetch.Copy

                        ' Every column except index 0 of every returned table is added to
                        ' CUS_tOthBnkAcct of the copy, with the value from that table's first row.
                        ' For example, columns [X, P, Q] add P and Q. Two tables sharing such a
                        ' column name make FnAssignToDS throw on the second add.
                        For loopcount As Integer = 0 To dsApprove.Tables.Count - 1
                            For loopcolcount As Integer = 1 To dsApprove.Tables(loopcount).Columns.Count - 1
                                Call Me.FnAssignToDS(dsUpdateauth, dsApprove.Tables(loopcount).Columns(loopcolcount).ToString, dsApprove.Tables(loopcount).Rows(0).Item(loopcolcount))
                            Next
                        Next

                        strXML = objTheDll.FnDSToXML(dsUpdateauth)

                        ' The stored record is updated with flag "N" and 1, then the pending entry
                        ' is deleted. Both must return "-1" for P003 and a commit; otherwise the
                        ' result is E001 and a rollback.
                        StrLclRet = objdal.FnUpdMemAsset(strMnuID, strUnqID, strXML, strDtTime, strUsrID, strAuth, intErrFlg, strOPRTN, strLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If StrCommitFld = "-1" Then
                            strErr = "P003"
                        Else
                            strErr = "E001"
                        End If
                    ElseIf StrAppFetchRegRecs(0) = "2" Then
                        strErr = "P014"
                    ElseIf StrAppFetchRegRecs(0) = "3" Then
                        strErr = "P007"
                        StrCommitFld = "0"
                    ElseIf StrAppFetchRegRecs(0) = "4" Then
                        strErr = "V040"
                        StrCommitFld = "0"
                    ElseIf StrAppFetchRegRecs(0) = "5" Then
                        strErr = "P008"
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

                    ' The message code chosen above selects the resource text appended to the
                    ' reply.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErr, "PROCESS", objTheDll.FNReadResource(strErr, strLang, "MSG"), "")

                ' Rejection. FnReject runs for the pending entry, then FnUpdMemAsset runs with
                ' flag "R". The update runs even if FnReject failed, but either failure rolls back
                ' both.
                Case "R"


                    Dim strRej As String

                    strRej = "R"
                    intAllowOverridecount = 0

                    strEditFlg = "N"

                    objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
                    TxnFlag = True

                    ' The update receives the plain data-set XML of dsRtn, not the
                    ' envelope-wrapped form used in the commit branches.
                    StringXml = objTheDll.FnDSToXML(dsRtn)

                    StrLclRet = objuna.FnReject(strUnqID, strMnuID, strScrMVal, StrOprBrId)

                    If StrLclRet(0) <> "-1" Then

                        StrCommitFld = "0"

                    End If
                    StrLclRet = objdal.FnUpdMemAsset(strMnuID, strUnqID, StringXml, strDtTime, strUsrID, strRej, intAllowOverridecount, strOPRTN, strLang)
                    If StrLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrCommitFld = "-1" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objTheDll.FNReadResource("P004", strLang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objTheDll.FNReadResource("E001", strLang, "MSG"), "")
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

            ' The reply XML is built after the transaction has ended, from dsRtn and all appended
            ' messages.
            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)


            Return StrRet

        Catch ex As Exception
            Throw
        Finally

            ' A transaction still flagged open here, whether after an exception or on a path that
            ' did not end it, is rolled back before the connection closes.
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)

        End Try

    End Function

#End Region

#Region "UI Event Functions"

    ''' <summary>
    ''' No argument is read and valrtn is never assigned, so the function returns Nothing on every
    ''' call.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)

        Dim valrtn As Object

        Return valrtn

    End Function

    ''' <summary>
    ''' Deletes a record for tag "D" inside one transaction that is begun before the Select. For any
    ''' other tag nothing is written, index 0 stays "-1", and Finally rolls back the still-open
    ''' transaction because TxnFlag stays True.
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal AllowOverride As Boolean = False)
        Try

            ' Defaults, so the reply is "-1" and the transaction commits unless a step changes
            ' them.
            StrRet(0) = "-1"
            StrLclRet(0) = "-1"
            StrCommitFld = "-1"

            Call FnAssgnEvToStr(strXML, ColnEntVar, dsobj)
            objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsRtn, StrErrMsg, _ScrXmlSchema)
            strTblName = dsRtn.Tables("CUS_tOthBnkAcct").TableName
            StrDispFld = dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("DCusId")
            StrBrid = CType(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID"), String)
            StrCusId = CType(dsRtn.Tables("CUS_tOthBnkAcct").Rows(0).Item("CusId"), String)
            strScrMVal = StrBrid & "|" & StrCusId

            dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusnsdt
            objDATxn.FuncCreateConnection(strUnqID, strConn)
            objDATxn.FuncBeginTransaction(strUnqID, IsolationLevel.ReadCommitted)
            TxnFlag = True

            Select Case strOPRTN
                Case "D"
                    objbl.ScrXmlSchema = _ScrXmlSchema
                    objbl.ScrXmlCaption = _ScrXmlCaption
                    ' A "-1" validation result deletes directly. Any other result falls back to
                    ' FnOthBnkseditChk, and only a "-1" from that check allows the same delete.
                    StrLclRet = objbl.FnRecValdtn(strUnqID, strXML)
                    If StrLclRet(0) = "-1" Then

                        ' Pending entries for the key are removed first. If that fails, the record
                        ' delete is skipped and the transaction rolls back.
                        StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                        If StrLclRet(0) <> "-1" Then
                            StrCommitFld = "0"

                        End If
                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"

                            End If

                            ' On success P002 is appended. On failure the data layer's text
                            ' replaces StrErrMsg and the status becomes "0".
                            If StrLclRet(0) = "-1" Then

                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                            Else
                                StrErrMsg = StrLclRet(1)
                                StrLclRet(0) = "0"

                            End If
                        End If
                    Else
                        ' Only index 0 is replaced. If the check does not return "-1", nothing is
                        ' written, the empty transaction commits, and the check's value is
                        ' returned as the status.
                        StrLclRet(0) = objdal.FnOthBnkseditChk(strUnqID, StrBrid, StrCusId)
                        If StrLclRet(0) = "-1" Then

                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strMnuID, strScrMVal, strLang)
                            If StrLclRet(0) <> "-1" Then
                                StrCommitFld = "0"

                            End If
                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objdal.FnDelOthBnkAcct(strUnqID, strMnuID, strXML, strOPRTN, StrBrid, StrCusId, strLang)
                                If StrLclRet(0) <> "-1" Then
                                    StrCommitFld = "0"

                                End If

                                If StrLclRet(0) = "-1" Then

                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P002", "PROCESS", objTheDll.FNReadResource("P002", strLang, "MSG"), "")
                                    StrLclRet(1) = StrErrMsg
                                Else
                                    StrErrMsg = StrLclRet(1)
                                    StrLclRet(0) = "0"

                                End If
                            End If
                        End If
                    End If

                    If Me.StrCommitFld = "-1" Then
                        objDATxn.FuncCommitTransaction(strUnqID)
                        TxnFlag = False
                    Else
                        objDATxn.FuncRollbackTransaction(strUnqID)
                        TxnFlag = False
                    End If
            End Select

            ' The reply XML replaces any message text placed in StrLclRet(1) above.
            StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, StrErrMsg)
            StrRet(1) = StrLclRet(1)
            StrRet(0) = StrLclRet(0)

            Return StrRet

        Catch ex As Exception
            Throw
        Finally
            If TxnFlag Then objDATxn.FuncRollbackTransaction(strUnqID)
            objDATxn.FuncCloseConnection(strUnqID)

        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen without opening a connection. The request is parsed twice: once into
    ''' the screen data set named DETAIL and once into an envelope data set. The business date and
    ''' branch are then copied into TBLCONTROL, and the method returns "-1" with the rebuilt XML.
    ''' </summary>
    Public Function FnInitPage(ByVal strxml As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            Dim tmpReqXML As New DataSet
            Dim tmpEnvXML As New DataSet
            Dim strInitRet(2) As String

            tmpReqXML.DataSetName = "DETAIL"

            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, tmpReqXML, StrErrMsg, _ScrXmlSchema)
            ' This overload fills the first table of tmpEnvXML with the envelope values read
            ' below.
            objXMLMsg.FuncGetXMLString(strxml, tmpEnvXML, tmpReqXML, StrErrMsg)

            tmpReqXML.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = tmpEnvXML.Tables(0).Rows(0).Item("evBusnsDt")
            tmpReqXML.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = tmpEnvXML.Tables(0).Rows(0).Item("evBrId")

            strInitRet(0) = "-1"
            strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, tmpReqXML, StrErrMsg)

            Return strInitRet

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the first envelope row into the request fields; each public method calls it before
    ''' anything else. dsData receives the screen data from the same parse.
    ''' </summary>
    Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsData As DataSet)

        Try

            Dim tmpXML As New DataSet

            objXMLMsg.FuncGetXMLString(strXML, tmpXML, dsData, StrErrMsg)
            strScrID = tmpXML.Tables(0).Rows(0).Item("evScrId")
            strUsrID = tmpXML.Tables(0).Rows(0).Item("evUsrId")
            strLang = tmpXML.Tables(0).Rows(0).Item("evUsrBrwLang")
            strOPRTN = tmpXML.Tables(0).Rows(0).Item("evOprtnTag")
            strMnuID = tmpXML.Tables(0).Rows(0).Item("evMnuId")
            strbusnsdt = tmpXML.Tables(0).Rows(0).Item("evBusnsDt")
            strDtTime = tmpXML.Tables(0).Rows(0).Item("evDateTime")

            ' For example, user "ab", screen "X1" and date-time "12 34" give "abX112 34", and
            ' removing the spaces gives "abX11234".
            strUnqID = strUsrID & strScrID & strDtTime
            strUnqID = Replace(strUnqID, " ", "")

            StrOprBrId = tmpXML.Tables(0).Rows(0).Item("evBrId")

            ' The connection string comes from configuration, not from the request.
            strConn = objBConfg.GetCnStr

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Adds ItmName as a String column to CUS_tOthBnkAcct and writes ItmVal into its rows. The row
    ''' count is taken from the first table of the set. Add throws DuplicateNameException if the
    ''' column already exists, which ends an approval with an exception.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try

            DSet.Tables("CUS_tOthBnkAcct").Columns.Add(ItmName, System.Type.GetType("System.String"))
            Dim inti As Integer
            For inti = 0 To DSet.Tables(0).Rows.Count - 1
                DSet.Tables("CUS_tOthBnkAcct").Rows(inti).Item(ItmName) = ItmVal.ToString
            Next

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Parses the request into the ds field, initialises objsys, asks it for the list items for
    ''' strPurpose under strUnqID, and returns them as XML. Both collections are passed empty, and
    ''' no connection is opened here.
    ''' </summary>
    Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

        Dim ListCol As New Collection
        Dim ListColum As New Collection
        ' This local shadows the dsRtn field, so building the list leaves the screen state
        ' unchanged.
        Dim dsRtn As New DataSet


        Try
            FnAssgnEvToStr(strxml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, StrErrMsg, _ScrXmlSchema)
            objsys.FuncInitComp()
            dsRtn = objsys.FnRtnListItem(strUnqID, strPurpose, ListColum, ListCol)
            FnRtnListItem = objTheDll.FnDSToXML(dsRtn)

        Catch ex As Exception
            Throw
        Finally

            dsRtn = Nothing
        End Try
    End Function

#Region "Properties"


    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, FnSetToDB also queues an unauthorized entry under this menu, using ParentXML
    ''' as its content.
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
    ''' Content of the parent's unauthorized entry. It is inserted only when the parent lookup
    ''' returns "0".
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
    ''' Schema used to parse every screen request. It is also copied to the validation and
    ''' data-access objects before they run.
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
    ''' Captions copied to the validation and data-access objects together with the schema.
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

End Class
End Namespace
