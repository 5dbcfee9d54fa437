' Server-side logic for a screen that maintains one mandate record (table Lon_tNachmandate) with a
' maker-checker queue. Screen state arrives and leaves as XML: it is parsed into the dsOM DataSet
' and the ColnEntVar entity collection, then serialised back. Each entry point returns a String
' array whose element 0 is a status code and element 1 is the response XML, carrying dsOM and the
' accumulated messages. FnSetToDB picks its path from the operation tag: "NC" and "MC" validate,
' write the record and insert or update a pending-approval entry, "A" applies the queued copy and
' deletes it, and "R" rejects it. Each path runs in one transaction that a failing step rolls
' back. State lives in instance fields shared by all methods, so each entry point reparses its
' input, and strUnqID must be derived before a connection is opened under it.
Imports System.Xml
Imports System.Data.SqlClient
Imports WELNONO.Loans_DAL
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTSeqCreator
Namespace OM_Loans
Public Class OM_Nach_mst_Add
    ''' <summary>
    ''' Screen data parsed from the request XML; table Lon_tNachmandate row 0 is the mandate being
    ''' edited. Every public entry point reparses into it, and approval ("A") replaces it with the
    ''' queued copy, so its content reflects only the latest call.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity values that travel with the screen XML (screen, user, menu, operation tag, timestamp,
    ''' branch, language, business date). They are read by key through FnRtnEntColValue and written
    ''' back together with dsOM by FuncSetXMLString.
    ''' </summary>
    Dim ColnEntVar() As Collection
    Dim strLang As String
    ''' <summary>
    ''' Rollback flag for FnSetToDB: any step that sets it to "Y" makes the method roll back instead
    ''' of commit. It is a field, so FnSetToDB clears it first to keep one call's failure from
    ''' leaking into the next call on the same instance.
    ''' </summary>
    Dim strTxnFlg As String = "N"

    '---Entity Column Members
    Dim strKeyID As String
    ''' <summary>
    ''' Branch and account joined as "BrID|Acctid", built in FnFetchFrmDB and passed to the
    ''' record-status lookup in the "U" path.
    ''' </summary>
    Dim strScrMVal As String

    'Connection String
    Dim strConn As String
    ''' <summary>
    ''' Message buffer: FuncAppendMessage adds to it and FuncSetXMLString embeds it in the response
    ''' XML, which is how validation and process messages reach the screen.
    ''' </summary>
    Dim StrErrMsg As String

    'XML Property Member
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String

    Dim strScrID As String
    Dim strUsrID As String

    Dim OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Connection and transaction key, built as menu + user + timestamp; for example menu "M1",
    ''' user "U7" and timestamp "T9" give "M1U7T9". Every objTxn and data-access call passes it, so
    ''' it must be set before a connection is opened.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Primary-key id read from TBLCONTROLDEF column HDU_PK_ID; the "U" fetch path uses it to find
    ''' the pending entry.
    ''' </summary>
    Dim strPKID As String

    Dim strBRSID As String
    Dim strLyears As String
    Dim strLMon As String
    Dim strLDay As String
    Dim strUYears As String
    Dim strUmon As String
    Dim strUday As String
    Dim strLAmt As String
    Dim strUAmt As String
    Dim dsUna As New DataSet
    Dim strLper As String
    Dim strUper As String

    Dim strslabdet As String
    ''' <summary>
    ''' When a parent menu id is set, the "NC" path can also queue _ParentXML under that menu, and
    ''' "MC" checks the entry under it.
    ''' </summary>
    Dim _ParentMnuId As String
    Dim _ParentScrId As String
    Dim _ParentXML As String


    'Priv Variables
    Dim strOprBrID As String
    Dim strTName As String
    ''' <summary>
    ''' Display value stored with a pending-approval entry; the "NC" and "MC" paths set it to the
    ''' user id.
    ''' </summary>
    Dim StrDispFld As String
    Dim strCrtdDtTime As String
    ''' <summary>
    ''' Pending-approval store used by the write paths: it fetches, inserts, updates, approves,
    ''' rejects and deletes queued XML by menu id and key.
    ''' </summary>
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim strBusnsDt As String
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    Dim objDAL As New WELNONO.Loans_DAL.DAL_Nach_mst_Add
    ''' <summary>
    ''' Connection and transaction handler. Each call is keyed by strUnqID, so begin, commit,
    ''' rollback and close all refer to the connection opened under that key.
    ''' </summary>
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Dim objDALComm As New clsYrEndRoutine

    Public Property ScrXmlSchema() As String
        Get
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property
    Public Property ScrXmlCaption() As String
        Get
            Return ScrCaptnSchema
        End Get
        Set(ByVal Value As String)
            ScrCaptnSchema = Value
        End Set
    End Property

    Public Property ParentScrId() As String
        Get
            Return _ParentScrId
        End Get
        Set(ByVal Value As String)
            _ParentScrId = Value
        End Set
    End Property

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
    ''' Asks the sequence service to set the next value for strUniqueID and the purpose, passing
    ''' strCurVal and an optional branch. The reply XML is parsed, and its first row decides the
    ''' result. If Changed is anything but "0", the service's Value is returned; otherwise strCurVal
    ''' comes back unchanged. Example: Changed "1" and Value "A102" with strCurVal "A101" return
    ''' "A102", while Changed "0" returns "A101". A reply with no table or no rows throws at the row
    ''' lookup.
    ''' </summary>
    Private Function FnSetNextAgentID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim strNextVal As String
            Dim dsNextID, DSTEMP As New DataSet
            dsNextID = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
            If Not dsNextID.Tables(0).Rows(0).Item("Changed") = "0" Then
                strNextVal = dsNextID.Tables(0).Rows(0).Item("Value")
            Else
                strNextVal = strCurVal
            End If
            Return strNextVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Parses strXML against XMLSchema into Coln and a fresh DS, then rewrites the caller's strXML
    ''' (ByRef) with the reserialised form. It then loads the session fields and derives strUnqID,
    ''' strTName and strPKID. Entity values come from the ColnEntVar field, except evBusnsDt, which
    ''' comes from Coln; every caller here passes ColnEntVar, so both are the same collection. It
    ''' throws if DS lacks Lon_tNachmandate or if TBLCONTROLDEF has no row.
    ''' </summary>
    Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' DS is ByRef, so the caller's dataset variable is replaced by the newly parsed one.
            DS = New DataSet
            Dim dsBuffer As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")
            strUnqID = strMnuID + strUsrID + strLogDt
            strTName = DS.Tables("Lon_tNachmandate").TableName
            ' Only the first TBLCONTROLDEF row is read; an empty table throws here and the
            ' exception is rethrown to the caller.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads data for the screen according to the operation tag. "N" returns the parsed screen, "M"
    ''' fills it from the stored mandate and its grid, and "U" returns the queued copy awaiting
    ''' approval. The connection opened here is closed in Finally, which also runs on the early
    ''' return of the "U" path. Element 0 of the result is "-1" on these paths and element 1 is the
    ''' response XML.
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim KeyID As String
        Try

            Dim ArrRes() As String
            ' ReDim(2) gives indices 0 to 2; callers read index 0 (status) and index 1 (XML).
            ReDim ArrRes(2)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Reparses the input and sets strUnqID, strOPRTN and strPKID; strUnqID has to exist
            ' before the connection below is opened under it.
            FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Example: BrID "101" and Acctid "A55" give "101|A55".
            strScrMVal = dsOM.Tables("Lon_tNachmandate").Rows(0).Item("BrID") + "|" + dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Acctid")
            Select Case strOPRTN

                Case "N"
                    'do nothing

                Case "M"
                    ' Edit mode looks the record up by its Uniqueid column, while FnSetToDB keys
                    ' the pending entry on "BrID|Acctid".
                    KeyID = dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Uniqueid")
                    '------------------------------ mas Edit Mode------------------------------------------------------------

                    '------------------------------ DSA Grid Edit Mode------------------------------------------------------------
                    Dim dscFrkdetails, dsFrkdetails, dsPetDet As New DataSet
                    ' A status of "-1" means the lookup succeeded and ArrRes(1) holds the record
                    ' XML. Only its first row is copied onto the screen row, column by column.
                    ' With no table or no rows, the screen keeps the values it was sent with.
                    ArrRes = objDAL.FnGetDSAField(strUnqID, KeyID)
                    If ArrRes(0) = "-1" Then
                        dscFrkdetails = objTdll.FnXMLToDS(ArrRes(1), "")
                        If dscFrkdetails.Tables.Count > 0 Then
                            If dscFrkdetails.Tables(0).Rows.Count > 0 Then
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("BrID") = dscFrkdetails.Tables(0).Rows(0).Item("BrID")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("AcctID") = dscFrkdetails.Tables(0).Rows(0).Item("AcctID")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("CusName") = dscFrkdetails.Tables(0).Rows(0).Item("CusName")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Sponcode") = dscFrkdetails.Tables(0).Rows(0).Item("Sponcode")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Utilicode") = dscFrkdetails.Tables(0).Rows(0).Item("Utilicode")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Nameofutility") = dscFrkdetails.Tables(0).Rows(0).Item("Nameofutility")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Action") = dscFrkdetails.Tables(0).Rows(0).Item("Action")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Actype") = dscFrkdetails.Tables(0).Rows(0).Item("Actype")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Debitamt") = dscFrkdetails.Tables(0).Rows(0).Item("Debitamt")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Maxamt") = dscFrkdetails.Tables(0).Rows(0).Item("Maxamt")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Legalacct") = dscFrkdetails.Tables(0).Rows(0).Item("Legalacct")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Micr") = dscFrkdetails.Tables(0).Rows(0).Item("Micr")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Nbank") = dscFrkdetails.Tables(0).Rows(0).Item("Nbank")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Frequency") = dscFrkdetails.Tables(0).Rows(0).Item("Frequency")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Strday") = dscFrkdetails.Tables(0).Rows(0).Item("Strday")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Strmonth") = dscFrkdetails.Tables(0).Rows(0).Item("Strmonth")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Stryear") = dscFrkdetails.Tables(0).Rows(0).Item("Stryear")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Endday") = dscFrkdetails.Tables(0).Rows(0).Item("Endday")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Endmonth") = dscFrkdetails.Tables(0).Rows(0).Item("Endmonth")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Endyear") = dscFrkdetails.Tables(0).Rows(0).Item("Endyear")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Cusinfo") = dscFrkdetails.Tables(0).Rows(0).Item("Cusinfo")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Telephone") = dscFrkdetails.Tables(0).Rows(0).Item("Telephone")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Mobileno") = dscFrkdetails.Tables(0).Rows(0).Item("Mobileno")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Emailid") = dscFrkdetails.Tables(0).Rows(0).Item("Emailid")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Approve") = dscFrkdetails.Tables(0).Rows(0).Item("Approve")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Imagename") = dscFrkdetails.Tables(0).Rows(0).Item("Imagename")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Cycle") = dscFrkdetails.Tables(0).Rows(0).Item("Cycle")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Legalacct") = dscFrkdetails.Tables(0).Rows(0).Item("Legalacct")
                                dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Nameofcus") = dscFrkdetails.Tables(0).Rows(0).Item("Nameofcus")
                            End If
                        End If
                    End If
                    ' The grid query reuses ArrRes, so only its own status decides this step. On
                    ' "-1", the rows are renamed to NewDataSet/ITEMDET and stored as
                    ' attribute-format XML in the DSADet_GrdXml column of the screen row.
                    ArrRes = objDAL.FuncSelDSA_GRD(strUnqID, KeyID)
                    If ArrRes(0) = "-1" Then
                        dsFrkdetails = objTdll.FnXMLToDS(ArrRes(1), "")
                        dsFrkdetails.DataSetName = "NewDataSet"
                        dsFrkdetails.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("Lon_tNachmandate").Rows(0).Item("DSADet_GrdXml") = objTdll.FnXMLInAttrFrmt(dsFrkdetails)
                    End If

                Case "U"
                    '------------------------------ mas UnAuth Mode------------------------------------------------------------
                    Dim dsUnAuth, dsAuth As New DataSet
                    ' The pending entry is found by strPKID. The reply's first table holds the
                    ' queued screen XML in row 0, column 0; that XML is parsed a second time into
                    ' dsAuth, and that copy, not dsOM, is what the screen receives.
                    ArrRes = objApprval.FnGETUnAuth(strUnqID, strPKID)
                    dsUnAuth = objTdll.FnXMLToDS(ArrRes(1), "")
                    dsAuth = objTdll.FnXMLToDS(dsUnAuth.Tables(0).Rows(0).Item(0), "")
                    ' This call runs before ColnEntVar is serialised below, so the response
                    ' carries the collection as this call leaves it.
                    Call objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    ArrRes(0) = "-1"
                    ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsAuth, StrErrMsg)
                    Return ArrRes
            End Select

            ' "N", "M" and any tag not listed above end here and return dsOM.
            ArrRes(0) = "-1"
            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrRes
        Catch
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Writes the screen according to the operation tag, with each path inside one ReadCommitted
    ''' transaction on the connection keyed by strUnqID. "NC" validates and inserts a new mandate,
    ''' then queues it for approval. "MC" checks the cycle, applies the modification and inserts or
    ''' updates the queued entry. "A" applies the queued copy and removes it, and "R" rejects it.
    ''' Element 0 of the result is the status and element 1 is the response XML with messages. A tag
    ''' outside these four leaves the Select, and the function returns Nothing.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

        Try
            Dim ArrRes, AcctRes, CnskRes As String()
            Dim Fetcharr() As String
            Dim KeyID, RefID, Newxml, Replstr, StrRefNum, StrMainTag, MsgNo As String
            Dim IndiviVal As String
            Dim StrBrID As String
            Dim ErrMsg As String
            Dim strCycleID As String
            Dim originaldate, actscode, Backdays, Forwarddays, StMntrcode As String
            Dim TODYDATE, Temporigdt As DateTime

            ReDim Fetcharr(2)
            ReDim ArrRes(2)
            ReDim AcctRes(2)
            ReDim CnskRes(2)

            strTxnFlg = ""
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            StrBrID = dsOM.Tables("Lon_tNachmandate").Rows(0).Item("BrID")

            ' Sets strUnqID, strBusnsDt and strPKID and replaces strXml with its reserialised
            ' form; the session fields read just above are read again inside this call.
            Call FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' strXml now holds the normalised screen XML that the write paths wrap in MAINTAG and
            ' pass to the data layer.
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Key of the pending-approval entry, for example "101|A55" for branch "101" and
            ' account "A55". Every queue call below uses it, so changing BrID or Acctid changes
            ' which entry is fetched, updated, approved or rejected.
            KeyID = dsOM.Tables("Lon_tNachmandate").Rows(0).Item("BrID") + "|" + dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Acctid")


            Select Case strOPRTN
                Case "NC"
                    StrDispFld = strUsrID
                    Newxml = objTdll.FnDSToXML(dsOM)
                    ' The screen XML keeps its values escaped.
                    StrMainTag = strXml
                    StrMainTag = "<MAINTAG>" + StrMainTag + "</MAINTAG>"

                    ' The branch check seeds ArrRes, and the checks below only move its status to
                    ' "-2". So the insert runs only when this call returned "-1" and every check
                    ' passed. Each failing check appends its own V002 message, so one submit can
                    ' report several.
                    ArrRes = objDAL.FnSAM_sChkBrid(strUnqID, StrMainTag)

                    ' These checks read Tables(0), so they rely on Lon_tNachmandate being the
                    ' first table in dsOM. Cycle must be exactly "5", "10" or "15"; "20" fails
                    ' here. A Cycle of "Select" fails both this check and the one further down,
                    ' giving two messages.
                    strCycleID = dsOM.Tables(0).Rows(0).Item("Cycle")
                    If strCycleID <> "5" And strCycleID <> "10" And strCycleID <> "15" Then
                        IndiviVal = "Selected cycle date is not allowed"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    ' Required text fields are compared with = "", so a value made only of spaces
                    ' passes these checks.
                    If dsOM.Tables(0).Rows(0).Item("Debitamt") = "" Then
                        IndiviVal = "Enter the Debitamt"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If


                    If dsOM.Tables(0).Rows(0).Item("Maxamt") = "" Then
                        IndiviVal = "Enter the Maxamt"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    If dsOM.Tables(0).Rows(0).Item("Legalacct") = "" Then
                        IndiviVal = "Enter the Legalaccountnumber"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    If dsOM.Tables(0).Rows(0).Item("Nameofcus") = "" Then
                        IndiviVal = "Enter the Accountholdername"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If
                    If dsOM.Tables(0).Rows(0).Item("Micr") = "" Then
                        IndiviVal = "Select MICR Code"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    If dsOM.Tables(0).Rows(0).Item("Actype") = "" Then
                        IndiviVal = "Actype Select does not allow"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    ' Any one placeholder left in the start date ("DD", "MM" or "YYYY") fails this
                    ' check; the same test follows for the end date.
                    If dsOM.Tables(0).Rows(0).Item("Strday") = "DD" Or dsOM.Tables(0).Rows(0).Item("Strmonth") = "MM" Or dsOM.Tables(0).Rows(0).Item("Stryear") = "YYYY" Then
                        IndiviVal = "DD Or MM Or YYYY does not allow select the value"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If
                    If dsOM.Tables(0).Rows(0).Item("Endday") = "DD" Or dsOM.Tables(0).Rows(0).Item("Endmonth") = "MM" Or dsOM.Tables(0).Rows(0).Item("Endyear") = "YYYY" Then
                        IndiviVal = "DD Or MM Or YYYY does not allow select the value"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    If dsOM.Tables(0).Rows(0).Item("Emailid") = "" Then
                        IndiviVal = "Email id"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    If dsOM.Tables(0).Rows(0).Item("Mobileno") = "" Then
                        IndiviVal = "Mobileno"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    If dsOM.Tables(0).Rows(0).Item("Cycle") = "Select" Then
                        IndiviVal = "Cycle select does not allow"
                        ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", IndiviVal, "")
                        ArrRes(0) = "-2"
                    End If

                    If ArrRes(0) = "-1" Then
                        ' This insert runs inside the transaction begun here, so a later failure
                        ' undoes it.
                        objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)
                        ' AcctRes(0) "-1" means the insert succeeded; anything else takes the
                        ' rollback branch further down.
                        AcctRes = objDAL.FnSAM_sSerTaxMstInsert(strUnqID, StrMainTag)

                        If AcctRes(0) = "-1" Then

                            If ArrRes(0) = "-1" Then
                                If dsOM.Tables(0).Rows(0).Item("Acctid") <> RefID Then
                                    Newxml = objTdll.FnDSToXML(dsOM)
                                End If

                            Else
                                'Rollback 
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"), "")
                                ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            ' With a parent menu set, a parent fetch returning "0" queues
                            ' _ParentXML under the parent menu first and then Newxml under this
                            ' menu; any other fetch result queues only Newxml. Without a parent
                            ' menu, only Newxml is queued. Any insert whose status is not "-1"
                            ' sets Replstr to "0".
                            If _ParentMnuId <> "" Then
                                ArrRes = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, KeyID, strOprBrID)
                                If ArrRes(0) = "0" Then
                                    ArrRes = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, KeyID, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                    If ArrRes(0) = "-1" Then
                                        ArrRes = objApprval.FnInsertUnAuth(strUnqID, strMnuID, KeyID, strOprBrID, StrDispFld, strUsrID, strLogDt, Newxml)
                                        If ArrRes(0) <> "-1" Then
                                            Replstr = "0"
                                        End If
                                    Else
                                        Replstr = "0"
                                    End If
                                Else
                                    ArrRes = objApprval.FnInsertUnAuth(strUnqID, strMnuID, KeyID, strOprBrID, StrDispFld, strUsrID, strLogDt, Newxml)
                                    If ArrRes(0) <> "-1" Then
                                        Replstr = "0"
                                    End If
                                End If
                            Else
                                ArrRes = objApprval.FnInsertUnAuth(strUnqID, strMnuID, KeyID, strOprBrID, StrDispFld, strUsrID, strLogDt, Newxml)
                                If ArrRes(0) <> "-1" Then
                                    Replstr = "0"
                                End If
                            End If
                            ' Replstr "0" leads to a rollback of the insert and the queue entries
                            ' together, with message 91. Otherwise the transaction commits with
                            ' P006. ArrRes(0) is left as the last queue call returned it.
                            If Replstr = "0" Then
                                strTxnFlg = "Y"
                            End If
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"), "")
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                            End If
                            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' The insert failed, so it is rolled back and the data layer's Msg
                            ' text is read into StrRefNum. ArrRes(0) is still the "-1" from the
                            ' branch check, so the caller sees "-1" together with a V002 message
                            ' naming Account.
                            objTxn.FuncRollbackTransaction(strUnqID)
                            Dim dtERes As DataSet
                            dtERes = objTdll.FnXMLToDS(AcctRes(1), "")
                            StrRefNum = dtERes.Tables(0).Rows(0).Item("Msg")

                            IndiviVal = "Account"
                            ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", ErrMsg, "")
                            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                    Else
                        ' The branch check or a validation failed. No transaction was begun, and
                        ' the response carries the accumulated messages with ArrRes(0) set to "-2"
                        ' or to the branch check's status.
                        ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    Return ArrRes

                Case "MC"
                    StrDispFld = strUsrID
                    StrMainTag = strXml

                    StrMainTag = "<MAINTAG>" + StrMainTag + "</MAINTAG>"

                    ArrRes = objDAL.FnSAM_sChkBrid(strUnqID, StrMainTag)

                    ' strBusnsDt is converted implicitly to DateTime; a value that does not parse
                    ' as a date throws, and the Catch rolls back and rethrows.
                    Temporigdt = strBusnsDt
                    Backdays = dsOM.Tables("Lon_tNachmandate").Rows(0).Item("excycleid")
                    ' excycleid must be numeric text, or Convert.ToInt32 throws before any check
                    ' runs.
                    actscode = Convert.ToInt32(Backdays) - 3
                    Forwarddays = Convert.ToInt32(Backdays) + 2

                    TODYDATE = Date.Now


                    originaldate = Temporigdt.Day

                    StMntrcode = dsOM.Tables(0).Rows(0).Item("excycleid")
                    ' Both tests read excycleid, so the accepted values are "20", "25", "30", "5",
                    ' "10" and "15"; "12" fails and sets "-2". Unlike "NC", this path checks
                    ' excycleid rather than Cycle, and it appends the formatted resource text.
                    If Not StMntrcode = "20" And Not StMntrcode = "25" And Not StMntrcode = "30" Then
                        If Not Backdays = "5" And Not Backdays = "10" And Not Backdays = "15" Then
                            IndiviVal = "Selected cycle date is not allowed"
                            ErrMsg = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(IndiviVal, objTdll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", ErrMsg, "")
                            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            ArrRes(0) = "-2"
                        End If
                    End If


                    ' A transaction is opened only when the branch check returned "-1" and the
                    ' cycle was accepted.
                    If ArrRes(0) = "-1" Then
                        objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                        ArrRes = objApprval.FnChkApprv(strUnqID, strMnuID)

                        ' A "0" from the approval check rolls back straight away with message 91,
                        ' and nothing is written.
                        If ArrRes(0) = "0" Then
                            'Auth Allowed
                            strTxnFlg = "Y"
                            objTxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"), "")
                            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else
                            Newxml = objTdll.FnDSToXML(dsOM)

                            ' The existing pending entry is looked up before the write so the
                            ' branch below knows whether to insert it or update it.
                            Fetcharr = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, KeyID, strOprBrID)

                            ' Applies the modification to the mandate table; a "0" marks the
                            ' transaction for rollback.
                            ArrRes = objDAL.FnSAM_sSerTaxMstInsertModify(strUnqID, StrMainTag)
                            If ArrRes(0) = "0" Then
                                strTxnFlg = "Y"
                            End If

                            ' A Fetcharr(0) of "0" inserts a new pending entry, and any other
                            ' value updates the existing one. Each of these calls replaces ArrRes,
                            ' so the status tested afterwards is the one from the last call made.
                            If Fetcharr(0) = "0" Then
                                'UnAuth Exists
                                ArrRes = objApprval.FnInsertUnAuth(strUnqID, strMnuID, KeyID, strOprBrID, StrDispFld, strUsrID, strLogDt, Newxml)
                                If ArrRes(0) <> "-1" Then
                                    strTxnFlg = "Y"
                                End If
                                ' With a parent menu set, the entry under that menu is fetched and
                                ' a "0" result marks rollback; nothing is inserted for the parent
                                ' on this path.
                                If _ParentMnuId <> "" Then
                                    'If the same key is already there?
                                    ArrRes = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, KeyID, strOprBrID)

                                    If ArrRes(0) = "0" Then
                                        If ArrRes(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                        If ArrRes(0) = "-1" Then
                                            If ArrRes(0) = "0" Then
                                                strTxnFlg = "Y"
                                            End If
                                        End If
                                    Else
                                        If ArrRes(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                    End If
                                Else
                                    If ArrRes(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If
                                End If
                            Else
                                ArrRes = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, KeyID, strOprBrID, StrDispFld, Newxml, strUsrID, strLogDt)
                                If ArrRes(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If

                            End If

                            ' "-1" with nothing marked for rollback gives message P001.
                            If ArrRes(0) = "-1" And strTxnFlg <> "Y" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                                ' ArrRes(1) is assigned twice here; the serialised screen from the
                                ' second assignment is what the caller gets.
                                ArrRes(1) = StrErrMsg
                                ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                ArrRes(0) = "-1"
                            Else
                                ArrRes(0) = "0"
                                ArrRes(1) = StrErrMsg
                                ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            ' The flag alone decides rollback or commit: any "Y" set above undoes
                            ' the modification and the queue change together.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                            End If
                        End If
                    Else
                        ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    Return ArrRes

                ' "A" applies the queued copy. FnApprove's status selects the path: "1" applies
                ' the copy and deletes the entry, "2" gives P014 with status "-1", "3" gives P007,
                ' "4" gives V040 and "5" gives P008. Every status except "1" and "2" marks the
                ' transaction for rollback.
                Case "A"
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    ArrRes = objApprval.FnApprove(strUnqID, strMnuID, KeyID, strOprBrID, strUsrID, strLogDt)

                    If Not ArrRes(0) = "1" And Not ArrRes(0) = "2" Then
                        strTxnFlg = "Y"
                    End If

                    If ArrRes(0) = "1" Then
                        Dim dsAuth, dsDAuth As DataSet
                        dsDAuth = New DataSet
                        dsAuth = New DataSet
                        ' For status "1", ArrRes(1) carries the queued entry. Its first table
                        ' holds the saved screen XML in row 0, column 0; that XML is parsed again
                        ' and copied into dsOM.
                        dsDAuth = objTdll.FnXMLToDS(ArrRes(1), "")
                        dsAuth = objTdll.FnXMLToDS(dsDAuth.Tables(0).Rows(0).Item(0), "")
                        dsOM = dsAuth.Copy
                        StrMainTag = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        StrMainTag = "<MAINTAG>" + StrMainTag + "</MAINTAG>"

                        ' StrMainTag is rebuilt above from the queued copy just loaded into dsOM,
                        ' so the mandate table is updated from the data the maker saved.
                        ArrRes = objDAL.FnSAM_sApprSerMst(strUnqID, StrMainTag, strOPRTN)
                        If ArrRes(0) = "0" Then
                            strTxnFlg = "Y"
                        End If

                        ' The pending entry is removed after the apply; a "0" from either step
                        ' marks rollback.
                        ArrRes = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, KeyID, strOprBrID)

                        If ArrRes(0) = "0" Then
                            strTxnFlg = "Y"
                        End If

                        ' P003 reports success with status "-1"; otherwise the status becomes "0"
                        ' and E001 is shown.
                        If ArrRes(0) = "-1" And strTxnFlg <> "Y" Then
                            MsgNo = "P003"
                        Else
                            ArrRes(0) = "0"
                            MsgNo = "E001"
                        End If

                    ElseIf ArrRes(0) = "2" Then
                        MsgNo = "P014"
                        ArrRes(0) = "-1"

                    ElseIf ArrRes(0) = "3" Then
                        MsgNo = "P007"

                    ElseIf ArrRes(0) = "4" Then
                        MsgNo = "V040"

                    ElseIf ArrRes(0) = "5" Then
                        MsgNo = "P008"
                    End If

                    ' Only E001 is sent with type "ERROR"; every other code goes as "Process". For
                    ' example, status "3" appends P007 as Process, and the rollback flag set above
                    ' undoes the transaction.
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, MsgNo, IIf(MsgNo = "E001", "ERROR", "Process"), objTdll.FNReadResource(MsgNo, strLang, "MSG"), "")

                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' For status "1", the response is built from the approved copy now in dsOM,
                    ' not from the screen that was submitted.
                    ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                    Return ArrRes

                Case "R"

                    ' "R" builds StrMainTag from the submitted screen XML, whereas "A" builds it
                    ' from the queued copy.
                    StrMainTag = strXml
                    StrMainTag = "<MAINTAG>" + StrMainTag + "</MAINTAG>"
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadCommitted)

                    ' A "0" from FnReject marks rollback but does not stop the data-layer call
                    ' that follows.
                    ArrRes = objApprval.FnReject(strUnqID, strMnuID, KeyID, strOprBrID)
                    If ArrRes(0) = "0" Then
                        strTxnFlg = "Y"
                    End If

                    ' The message shown depends on this call and on FnReject's result, which also
                    ' decides whether the transaction is rolled back.
                    ArrRes = objDAL.FnSAM_sApprSerMst(strUnqID, StrMainTag, strOPRTN)
                    If ArrRes(0) = "0" Then
                        strTxnFlg = "Y"
                    End If

                    ' "-1" with the reject held gives P004. Anything else gives E001.
                    If ArrRes(0) = "-1" And strTxnFlg <> "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                        ArrRes(1) = StrErrMsg
                        ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ArrRes(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        ArrRes(1) = StrErrMsg
                        ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If

                    Return ArrRes

            End Select
        Catch ex As Exception
            ' Rollback is attempted before closing; Finally then calls FuncCloseConnection again,
            ' so the close runs twice on this path.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' Runs no delete. It echoes the parsed screen back with ArrRes(0) "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ArrRes(2) As String
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ArrRes(0) = "-1"
            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrRes
        Catch ex As Exception
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function

    ''' <summary>
    ''' The response depends only on XMLStr: the screen is parsed and serialised back with status
    ''' "-1", and no data access takes place.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsDraftCrd As New DataSet
            Dim ArrRes(2) As String

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            'Call this function only at UI event onchange of ddl

            ArrRes(0) = "-1"
            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return ArrRes

        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Prepares a new screen: the parsed mandate row gets the session branch as BrID and the
    ''' session business date as Mandatedate, and the screen is returned with status "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

        Try
            Dim ArrRes(2) As String
            ' Starts from a fresh dataset so nothing from an earlier call on this instance
            ' survives into the new page.
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            dsOM.Tables("Lon_tNachmandate").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            dsOM.Tables("Lon_tNachmandate").Rows(0).Item("Mandatedate") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBusnsDt")


            ArrRes(0) = "-1"
            ArrRes(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return ArrRes
        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns list items as DataSet XML, not as the status array the other entry points return. It
    ''' builds strUnqID itself from user, menu and timestamp rather than through FnAsgnXMLToStrVar.
    ''' It then initialises the data component and passes the purpose with two empty collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim clVal As New Collection
            Dim clVal1 As Collection


            Dim strOut As String

            clVal1 = New Collection

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strUnqID = strMnuID + strUsrID + strLogDt

            objDALBSy.FuncInitComp()

            ' dsOM is overwritten with the list dataset; later entry points reparse it from their
            ' own input.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, clVal1, clVal)

            strOut = objTdll.FnDSToXML(dsOM)
            Return strOut
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads the next value of the sequence for strPurpose and the branch from the first row's
    ''' Value column. With no rows, the function ends without a Return and yields Nothing.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String)
        Dim dsNum As DataSet
        Dim StrNextNum As String
        Try
            dsNum = New DataSet
            Dim DSTEMP As New DataSet
            dsNum = objTdll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, StrBrid), "")
            If dsNum.Tables(0).Rows.Count > 0 Then
                StrNextNum = dsNum.Tables(0).Rows(0).Item("Value")
                Return StrNextNum
            End If
        Catch
            Throw
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Writes one control directive (enable, visible, read-only, row hide, clear, focus target)
    ''' into table TBLOMTASK of dsTask. With IsNewDataRow, a new row is appended and filled;
    ''' otherwise the last existing row is overwritten, and an empty table then throws at index -1.
    ''' An omitted Char flag is Nothing, which VB compares as ChrW(0), and is written as ""; an
    ''' omitted or empty focus id is written as "" too. Example: with 2 rows, IsNewDataRow True,
    ''' CtlID "txtA" and enable "Y", row index 2 is added with ENABLE "Y" and the other flags "".
    ''' </summary>
    Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            Dim Cnt As Integer
            Dim DRow As DataRow
            Cnt = dsTask.Tables("TBLOMTASK").Rows.Count - 1 'does begin with 0
            If IsNewDataRow = True Then
                Cnt = Cnt + 1
                ' Cnt equals Rows.Count after the increment, so this test holds and a row is added
                ' each time a new row is requested.
                If dsTask.Tables("TBLOMTASK").Rows.Count <= Cnt Then
                    DRow = dsTask.Tables("TBLOMTASK").NewRow
                    dsTask.Tables("TBLOMTASK").Rows.Add(DRow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("CTLID") = CtlID
            If Not yRnEnable = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("ENABLE") = ""
            End If
            If Not yRnVisible = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("VISIBLE") = ""
            End If
            If Not yRnReadOnly = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("READONLY") = ""
            End If
            If Not yRnRowHide = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("ROWHIDE") = ""
            End If
            If Not yRnClearCtl = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("CLEARCTL") = ""
            End If
            If Not FocusToCtlID = Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(Cnt).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds string column ItmName to the first table and writes ItmVal into every row; an empty
    ''' ItmVal leaves the new column null in all rows. If a column with that name already exists,
    ''' Columns.Add throws DuplicateNameException.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            Dim RCnt As Integer
            For RCnt = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(RCnt).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

End Class
End Namespace
