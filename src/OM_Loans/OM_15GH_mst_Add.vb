' Serves one screen that maintains mandate records held in the Lon_tNachmandate table of the
' screen XML, turning each call's XML into the dsOM dataset and the ColnEntVar session collection
' through the XML message object. Session values such as user, menu, time and operation tag are
' copied into fields, and menu, user and time are joined into strUnqID, the key under which objTxn
' opens the connection and transaction. FnFetchFrmDB loads a record for modify or from the
' unauthorized queue. FnSetToDB checks the branch, inserts or queues the record, and on approve or
' reject archives it through the DAL and clears the queue, committing or rolling back from
' strTxnFlg. ScrXmlSchema must be set first, since each parse passes it. The screen-facing methods
' return an array whose element 0 is "-1" on success and whose element 1 is the re-serialized
' screen XML with any appended messages.
Imports System.Data
Imports Microsoft.VisualBasic.Strings
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports System.Data.SqlClient
Imports WELNONO.Loans_DAL
Imports System.Collections.ObjectModel

Namespace OM_Loans
Public Class OM_15GH_mst_Add
#Region "Class Level Variable"
    ''' <summary>
    ''' Screen dataset whose Lon_tNachmandate row 0 is the record being worked on; it is rebuilt on
    ''' each call and, on approval, replaced by the copy read from the unauthorized queue.
    ''' </summary>
    Private dsOM As DataSet
    ''' <summary>
    ''' Session collection array handed to every FuncGetXMLString and FuncSetXMLString call; session
    ''' values such as evUsrId and evOprtnTag are then read from it with FnRtnEntColValue.
    ''' </summary>
    Private ColnEntVar() As Microsoft.VisualBasic.Collection
    Dim strLang As String
    ''' <summary>
    ''' Set to "Y" when any step of a FnSetToDB operation fails, which makes the branch roll back
    ''' instead of commit. The field outlives a call, so FnSetToDB clears it to "" before doing
    ''' anything else.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    Dim strKeyID As String
    Dim strScrMVal As String
    Dim strConn As String
    Dim StrErrMsg As String
    Dim XMLSchema As String
    Dim ScrCaptnSchema As String
    Dim strScrID As String
    Dim strUsrID As String
    Dim OprBrID As String
    Dim strOPRTN As String
    Dim strMnuID As String
    Dim strLogDt As String
    ''' <summary>
    ''' Menu id, user id and log time joined, for example "M1" + "U7" + "T9" gives "M1U7T9"; every
    ''' objTxn, DAL and queue call uses it as the key of the same connection and transaction.
    ''' </summary>
    Dim strUnqID As String
    ''' <summary>
    ''' Key read from the HDU_PK_ID column of TBLCONTROLDEF; the "U" branch of FnFetchFrmDB uses it
    ''' to fetch the queued record.
    ''' </summary>
    Dim strPKID As String
    ''' <summary>
    ''' strBRSID carries the screen XML wrapped in a MAINTAG element, which is the form passed to
    ''' the DAL branch check, insert and archival calls.
    ''' </summary>
    Dim strBRSID, strLyears, strLMon, strLDay, strUYears, strUmon, strUday, strLAmt, strUAmt As String
    Dim dsUna As New DataSet
    ''' <summary>
    ''' When _ParentMnuId is not empty, the create and modify branches of FnSetToDB also queue
    ''' _ParentXML under the parent menu before queuing this screen's record.
    ''' </summary>
    Dim strLper, strUper, strslabdet, _ParentMnuId, _ParentScrId, _ParentXML As String
#End Region
#Region "Objects used"
    'Business logic layer creation
    Dim objApprval As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

    ''' <summary>
    ''' Operator branch taken from evBrId; it is passed as the branch argument of every
    ''' unauthorized-queue call.
    ''' </summary>
    Dim strOprBrID, strTName As String

    ''' <summary>
    ''' Display value stored with each queued record; the create and modify branches set it to the
    ''' user id.
    ''' </summary>
    Dim StrDispFld As String
    Dim strCrtdDtTime As String

    Dim strBusnsDt As String
    Dim objBSyGen As New WELNONO.WELNONOGEN.clsWELNONOGEN
    Dim objDALBSy As New WELNONO.DAL_WELNONO.clsWELNONO
    ''' <summary>
    ''' Screen-specific data layer used for the record fetch, the grid fetch, the branch check, the
    ''' insert and the approve or reject archival.
    ''' </summary>
    Dim objDAL As New WELNONO.Loans_DAL.DAL_15GH_mst_Add
    ''' <summary>
    ''' Connection and transaction holder keyed by strUnqID: FuncCreateConnection must run before
    ''' FuncBeginTransaction, and the Finally blocks close the connection again under the same key.
    ''' </summary>
    Dim objTxn As New DAComCon
    'Need XML message objects
    Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    'Need Bconfig class obect

    Dim objBConfg As New WELNONOFRW.FRW.CBS_Config.CBS_Config
    'Need Sequence generator class object

    Dim objSeqGen As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Dim objUnAuth As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized()
    Dim objDrafts As New WELNONOFRW.FRW.TTDraft.DAL_Draft
    Dim objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip()
    Dim objDALComm As New clsYrEndRoutine

    ''' <summary>
    ''' Schema text passed to each FuncGetXMLString call, so the caller must assign it before
    ''' invoking any method that parses screen XML.
    ''' </summary>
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
    ''' <summary>
    ''' Parent screen XML queued under ParentMnuId by FnSetToDB; it is stored as given and not
    ''' parsed here.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal Value As String)
            _ParentXML = Value
        End Set
    End Property
#End Region
#Region "getting next id from the sequence"
    ''' <summary>
    ''' Advances a named sequence through SetNextValue and returns the new value when the result
    ''' row's Changed column is not "0", otherwise the passed current value. For example Changed "1"
    ''' with Value "105" gives "105", and Changed "0" gives strCurVal back. No return type is
    ''' declared, so the result is typed Object.
    ''' </summary>
    Private Function FnSetNextAgentID(ByVal strUniqueID As String, ByVal strCurVal As String, _
 ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim DS1, DS2 As DataSet
            Dim strVal As String
            DS1 = New DataSet
            DS2 = New DataSet
            DS2 = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, , strBrID))
            ' Row 0 of the first table must exist; an empty result raises an index error, which
            ' the Catch rethrows unchanged.
            If DS2.Tables(0).Rows(0)("Changed") <> "0" Then
                strVal = DS2.Tables(0).Rows(0)("Value")
            Else
                strVal = strCurVal
            End If
            Return strVal
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region
#Region "Transfer XML to string variables"
    ''' <summary>
    ''' function for transfering the xml values into variables and dataset
    ''' </summary>
    ''' <param name="strXML">passing the xml string</param>
    ''' <param name="Coln">paasing the collection array variable</param>
    ''' <param name="DS">passing the dataset</param>
    ''' <remarks></remarks>
    Public Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Microsoft.VisualBasic.Collection, ByRef DS As DataSet)
        Try
            ' DS is ByRef, so assigning a new dataset here replaces the caller's dsOM before it is
            ' filled again from strXML.
            DS = New DataSet
            Dim DsTemp As New DataSet

            'Passing the xml string to the databind function
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)

            'Setting the xml string variable
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)

            ' These session values come from the ColnEntVar field, while evBusnsDt below is read
            ' from Coln; both callers in this class pass ColnEntVar, so the two sources are the
            ' same array.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")

            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")
            ' Built only after menu, user and time are read, so anything that needs strUnqID has
            ' to run after this method.
            strUnqID = strMnuID + strUsrID + strLogDt
            ' DataTableCollection returns Nothing for a missing table name, so XML without a
            ' Lon_tNachmandate table fails here with a null reference.
            strTName = DS.Tables("Lon_tNachmandate").TableName
            ' TBLCONTROLDEF must hold at least one row, otherwise this line throws and the call
            ' fails before a connection is opened.
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

        Catch
            Throw
        End Try

    End Function
#End Region
#Region "Function FnFetchFrmDB"
    ''' <summary>
    ''' Loads the screen for the operation tag from the session: "N" returns the parsed screen as
    ''' is, "M" overlays the stored record and its grid onto row 0, and "U" returns the queued
    ''' unauthorized copy. The connection opened here is closed in Finally on every path, including
    ''' the early return of "U".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Dim strAmt, strBrCode As String
        Dim arrFetchVal() As String
        Dim DSOut, DSDSADet, DSDSADet_Grd As DataSet
        Dim strAcctId As String

        Try
            ' Three elements, 0 to 2; only 0 (status) and 1 (XML) are filled.
            ReDim arrFetchVal(2)
            ' The first parse fills ColnEntVar and dsOM; FnAsgnXMLToStrVar then parses again into
            ' a new dataset and sets strUnqID, which the connection call below depends on.
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)
            strConn = objBConfg.GetCnStr
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Record key of branch and account joined with a pipe, for example BrID "001" and
            ' Acctid "A9" give "001|A9"; only the "U" branch passes it on.
            strScrMVal = (dsOM.Tables("Lon_tNachmandate").Rows(0)("BrID") + "|" + dsOM.Tables("Lon_tNachmandate").Rows(0)("Acctid"))
            ' "N" has no case body, so it falls through to the common serialization after the
            ' Select.
            Select Case strOPRTN
                Case "N"
                Case "M"
                    strAcctId = dsOM.Tables("Lon_tNachmandate").Rows(0)("AcctID")
                    DSDSADet = New DataSet
                    DSDSADet_Grd = New DataSet
                    DSOut = New DataSet
                    'calling the DAL Function for fetching from the DB
                    arrFetchVal = objDAL.FnGetDSAField(strUnqID, strAcctId)
                    ' "-1" is the DAL success code and element 1 then holds the record XML; on any
                    ' other code, or an empty result, row 0 keeps the values the screen sent.
                    If arrFetchVal(0) = "-1" Then
                        DSDSADet = objTdll.FnXMLToDS(arrFetchVal(1))
                        If DSDSADet.Tables.Count > 0 Then
                            If DSDSADet.Tables(0).Rows.Count > 0 Then
                                ' Each column is copied by name, so a column missing from either
                                ' the screen table or the DAL result throws and aborts the fetch.
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("BrID") = DSDSADet.Tables(0).Rows(0)("BrID")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("AcctID") = DSDSADet.Tables(0).Rows(0)("AcctID")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("CusName") = DSDSADet.Tables(0).Rows(0)("CusName")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Mandatedate") = DSDSADet.Tables(0).Rows(0)("Mandatedate")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Sponcode") = DSDSADet.Tables(0).Rows(0)("Sponcode")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Utilicode") = DSDSADet.Tables(0).Rows(0)("Utilicode")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Nameofutility") = DSDSADet.Tables(0).Rows(0)("Nameofutility")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Action") = DSDSADet.Tables(0).Rows(0)("Action")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Actype") = DSDSADet.Tables(0).Rows(0)("Actype")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Debitamt") = DSDSADet.Tables(0).Rows(0)("Debitamt")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Maxamt") = DSDSADet.Tables(0).Rows(0)("Maxamt")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Legalacct") = DSDSADet.Tables(0).Rows(0)("Legalacct")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Nameofcus") = DSDSADet.Tables(0).Rows(0)("Nameofcus")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Micr") = DSDSADet.Tables(0).Rows(0)("Micr")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Nbank") = DSDSADet.Tables(0).Rows(0)("Nbank")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Frequency") = DSDSADet.Tables(0).Rows(0)("Frequency")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Startdate") = DSDSADet.Tables(0).Rows(0)("Startdate")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("endate") = DSDSADet.Tables(0).Rows(0)("endate")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Cusinfo") = DSDSADet.Tables(0).Rows(0)("Cusinfo")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Telephone") = DSDSADet.Tables(0).Rows(0)("Telephone")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Mobileno") = DSDSADet.Tables(0).Rows(0)("Mobileno")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Emailid") = DSDSADet.Tables(0).Rows(0)("Emailid")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Imagename") = DSDSADet.Tables(0).Rows(0)("Imagename")
                                dsOM.Tables("Lon_tNachmandate").Rows(0)("Status") = DSDSADet.Tables(0).Rows(0)("Status")
                            End If
                        End If
                    End If
                    ' The grid rows come from a separate DAL call. The dataset and its first table
                    ' are renamed before serialization, so the attribute-format XML stored in
                    ' DSADet_GrdXml carries the names NewDataSet and ITEMDET whatever names the
                    ' DAL used.
                    arrFetchVal = objDAL.FuncSelDSA_GRD(strUnqID, strAcctId)
                    If arrFetchVal(0) = "-1" Then
                        DSDSADet_Grd = objTdll.FnXMLToDS(arrFetchVal(1))
                        DSDSADet_Grd.DataSetName = "NewDataSet"
                        DSDSADet_Grd.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("Lon_tNachmandate").Rows(0)("DSADet_GrdXml") = objTdll.FnXMLInAttrFrmt(DSDSADet_Grd)
                    End If
                Case "U"
                    Dim DSDelFetch As New DataSet
                    Dim DSDelUnAuth As New DataSet
                    ' The queued record is nested: element 1 parses to a table whose first cell
                    ' holds the record's own XML, which is parsed a second time into DSDelUnAuth.
                    arrFetchVal = objApprval.FnGETUnAuth(strUnqID, strPKID)
                    DSDelFetch = objTdll.FnXMLToDS(arrFetchVal(1), )
                    DSDelUnAuth = objTdll.FnXMLToDS(DSDelFetch.Tables(0).Rows(0)(0))
                    'Call DAL
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    ' The "U" result is built from DSDelUnAuth, not dsOM, so the screen shows the
                    ' queued copy rather than the values it sent.
                    arrFetchVal(0) = "-1"
                    'Load all the values to dataset for display
                    arrFetchVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DSDelUnAuth, StrErrMsg)
                    'send the output string
                    Return arrFetchVal
            End Select

            ' Reached only by "N", "M" and tags that match no case.
            arrFetchVal(0) = "-1"
            arrFetchVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            Return arrFetchVal

        Catch
            Throw
        Finally
            ' Runs after the Return inside Try as well, so the connection under strUnqID is closed
            ' for every operation tag.
            objTxn.FuncCloseConnection(strUnqID)


        End Try
    End Function
#End Region
#Region "Function SetToDB"
    ''' <summary>
    ''' Saves the screen by operation tag: "NC" checks the branch, inserts through the DAL and
    ''' queues the record for approval; "MC" only queues or updates the queued copy; "A" archives
    ''' the queued copy and deletes it from the queue; "R" rejects and archives. Each branch opens
    ''' its own transaction on the connection created below and ends it from strTxnFlg and the step
    ''' results. A tag that matches no case leaves the result unassigned, so Nothing is returned.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            'xml retrieval from UIEvent
            Dim nomin As DataSet
            Dim AccSLNo, strMsgList, Parmetr, listforacc As String
            Dim ArrOut(2), ArrSelAprv(2) As String
            Dim ArrSelUnAuth(2), ArrOut1(2) As String
            Dim strRecCrtStatus, strSerNo As String
            Dim intTelID As Integer

            Dim IntAccYr, strFinalVal, strBrid As String


            ' Cleared because the field keeps the previous call's value on the same instance.
            strTxnFlg = ""
            ' These fields are read from the first parse, and strBrid from that parse's dataset,
            ' before FnAsgnXMLToStrVar replaces dsOM and sets strUnqID and strPKID.
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strBrid = (dsOM.Tables("Lon_tNachmandate").Rows(0)("BrID"))
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)
            'Setting the xml string variable

            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' strXml now holds the screen XML as re-serialized from dsOM and ColnEntVar; the "NC",
            ' "MC" and "R" branches wrap this form in MAINTAG.
            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

            strConn = objBConfg.GetCnStr
            ' Opened once for the whole call; each branch begins its transaction only after its
            ' own checks pass.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' BrID and Acctid joined with a pipe, for example "002|L55", is the record key of
            ' every queue call below.
            strFinalVal = (dsOM.Tables("Lon_tNachmandate").Rows(0)("BrID") + "|" + dsOM.Tables("Lon_tNachmandate").Rows(0)("Acctid"))
            Select Case strOPRTN
                ' Create: the branch check must return "-1" before a transaction starts; otherwise
                ' V012 is appended and nothing is written.
                Case "NC"
                    StrDispFld = strUsrID
                    ' This dataset XML, not the MAINTAG text, is the payload stored with the
                    ' queued record.
                    strMsgList = objTdll.FnDSToXML(dsOM)
                    ' Wraps the screen XML, its values still escaped, in MAINTAG, so the DAL gets
                    ' one root element. MC, A and R repeat this step and must stay in line.
                    strBRSID = strXml
                    strBRSID = "<MAINTAG>" + strBRSID + "</MAINTAG>"
                    ArrSelAprv = objDAL.FnSAM_sChkBrid(strUnqID, strBRSID)
                    If ArrSelAprv(0) = "-1" Then
                        objTxn.FuncBeginTransaction(strUnqID)
                        ' The DAL insert runs inside the transaction, so the rollbacks below also
                        ' undo it.
                        ArrOut = objDAL.FnSAM_sSerTaxMstInsert(strUnqID, strBRSID)
                        If ArrOut(0) = "-1" Then
                            If ArrSelAprv(0) = "-1" Then
                                If dsOM.Tables(0).Rows(0).Item("Acctid") <> AccSLNo Then
                                    strMsgList = objTdll.FnDSToXML(dsOM)
                                End If
                            Else
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"), "")
                                ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If

                            ' With a parent menu, FnFetchFrmUnAuth returning "0" leads to queuing
                            ' _ParentXML under the parent menu first, and this record is queued
                            ' only if that insert returns "-1"; any other fetch result queues just
                            ' this record. strRecCrtStatus "0" marks a failed queue insert.
                            If _ParentMnuId <> "" Then
                                ArrSelAprv = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strFinalVal, strOprBrID)
                                If ArrSelAprv(0) = "0" Then
                                    ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                    If ArrSelAprv(0) = "-1" Then
                                        ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strMsgList)
                                        If ArrSelAprv(0) <> "-1" Then
                                            strRecCrtStatus = "0"
                                        End If
                                    Else
                                        strRecCrtStatus = "0"
                                    End If
                                Else
                                    ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strMsgList)
                                    If ArrSelAprv(0) <> "-1" Then
                                        strRecCrtStatus = "0"
                                    End If
                                End If
                            Else
                                ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strMsgList)
                                If ArrSelAprv(0) <> "-1" Then
                                    strRecCrtStatus = "0"
                                End If
                            End If

                            ' strTxnFlg is not set anywhere in this branch, so strRecCrtStatus
                            ' alone decides; one failed queue insert rolls back the DAL insert as
                            ' well.
                            If strTxnFlg = "Y" Or strRecCrtStatus = "0" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"))
                            End If
                            ' Element 0 keeps the code of the last queue call, and element 1
                            ' becomes the screen XML with the P006 or E001 message.
                            ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        Else
                            ' On a failed insert, element 1 of the DAL result parses to a table
                            ' whose Msg column overwrites strFinalVal; the reply itself carries
                            ' V002 with the word "Account" as its parameter.
                            objTxn.FuncRollbackTransaction(strUnqID)
                            ''xml values store in the dataset
                            nomin = objTdll.FnXMLToDS(ArrOut(1), )
                            strFinalVal = nomin.Tables(0).Rows(0).Item("Msg")
                            listforacc = "Account"
                            Parmetr = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(listforacc, objTdll.FNReadResource("V002", strLang, "MSG"))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", Parmetr, "")
                            ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If

                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"))
                        ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    FnSetToDB = ArrSelAprv

                ' Modify: the DAL writes nothing here; only the queued copy under strFinalVal is
                ' inserted or updated, after the same branch check as create.
                Case "MC"
                    StrDispFld = strUsrID

                    strBRSID = strXml
                    strBRSID = "<MAINTAG>" + strBRSID + "</MAINTAG>"
                    ArrSelAprv = objDAL.FnSAM_sChkBrid(strUnqID, strBRSID)
                    If ArrSelAprv(0) = "-1" Then
                        objTxn.FuncBeginTransaction(strUnqID)
                        ''
                        '' Check if approval required for Modify operation:
                        ''
                        ArrSelAprv = objApprval.FnChkApprv(strUnqID, strMnuID)
                        If ArrSelAprv(0) = "0" Then
                            strTxnFlg = "Y"
                            objTxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            'Converting the DataSet to XML because it is not easy
                            'to handle in the Toolbox level
                            strMsgList = objTdll.FnDSToXML(dsOM)
                            'Checking for the record whether it is Create/Modify so that


                            ''
                            '' Check if record is unauthorised one for Create/Modify
                            ''
                            ArrSelUnAuth = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID)
                            If ArrSelAprv(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                            If ArrSelUnAuth(0) = "0" Then

                                'Inserting the Parent Screen record in to the global unauth table for authorization
                                If _ParentMnuId <> "" Then
                                    ArrSelAprv = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strFinalVal, strOprBrID)
                                    If ArrSelAprv(0) = "0" Then
                                        ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                        ' A failed parent insert sets the flag and skips this
                                        ' record; only "-1" from the parent insert leads on to
                                        ' queuing this record.
                                        If ArrSelAprv(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                        If ArrSelAprv(0) = "-1" Then
                                            'Calling the Toolbox level insert function for Inserting the record
                                            ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strMsgList)
                                            If ArrSelAprv(0) = "0" Then
                                                strTxnFlg = "Y"
                                            End If
                                        End If
                                    Else
                                        ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strMsgList)
                                        If ArrSelAprv(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                    End If
                                Else
                                    ArrSelAprv = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strMsgList)
                                    If ArrSelAprv(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If
                                End If
                            Else
                                ''Calling the Toolbox level udpate function for updating the record
                                ArrSelAprv = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID, StrDispFld, strMsgList, strUsrID, strLogDt)
                                If ArrSelAprv(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If

                            End If

                            'The unauth record is inserted or updated in the branch above.
                            ' The P001 or E001 message depends only on the result of that insert
                            ' or update.
                            If ArrSelAprv(0) = "-1" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                                ArrSelAprv(1) = StrErrMsg
                                ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                ArrSelAprv(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                                ArrSelAprv(1) = StrErrMsg
                                ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                            End If
                            ' The flag can be set by any earlier step while the message above
                            ' reflects only the last call, so a failed parent insert gives E001
                            ' and a rollback together.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                            End If
                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"), "")
                        ArrSelAprv(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    FnSetToDB = ArrSelAprv

                ' Approve: FnApprove's code picks the path. "1" archives the queued copy and
                ' deletes it from the queue, "2" is reported as success with P014, "3", "4" and
                ' "5" map to P007, V040 and P008. Every code other than "1" or "2" sets the flag,
                ' so the transaction rolls back.
                Case "A"
                    'Approving the record

                    objTxn.FuncBeginTransaction(strUnqID)

                    ArrOut1 = objApprval.FnApprove(strUnqID, strMnuID, strFinalVal, strOprBrID, strUsrID, strLogDt)
                    If ArrOut1(0) <> "1" And ArrOut1(0) <> "2" Then
                        strTxnFlg = "Y"
                    End If
                    If ArrOut1(0) = "1" Then
                        Dim strXmlTemp As String
                        Dim TmpDs, TmpDS_UA As DataSet
                        TmpDs = New DataSet
                        TmpDS_UA = New DataSet
                        'Converting the xml to DataSet
                        TmpDs = objTdll.FnXMLToDS(ArrOut1(1))

                        'To get the unauthorized records
                        TmpDS_UA = objTdll.FnXMLToDS((TmpDs.Tables(0).Rows(0).Item(0)))
                        ' dsOM becomes a copy of the queued record, so the archival input and the
                        ' reply both show the queued data rather than the screen's.
                        dsOM = TmpDS_UA.Copy
                        strBRSID = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strBRSID = "<MAINTAG>" + strBRSID + "</MAINTAG>"

                        ' Archival receives strBRSID, rebuilt above from the queued copy now in
                        ' dsOM.
                        ArrOut1 = objDAL.FnSAM_sApprSerMst(strUnqID, strBRSID, strOPRTN)
                        ''Checking if the Archival is succesful or not
                        If ArrOut1(0) = "0" Then
                            strTxnFlg = "Y"
                        End If 'Checking for failure of archival

                        ' The queue deletion runs even when the archival failed; the flag then
                        ' turns the commit into a rollback.
                        ArrOut1 = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, strFinalVal, strOprBrID)
                        ''Checking if the deletion is succesful or not
                        If ArrOut1(0) = "0" Then
                            strTxnFlg = "Y"
                        End If 'Checking for failure of deletion

                        ' P003 only when the archival and the deletion both held.
                        If ArrOut1(0) = "-1" And strTxnFlg <> "Y" Then
                            strRecCrtStatus = "P003"
                        Else
                            ' Forced to "0" so the caller sees a failure even when the deletion
                            ' itself returned "-1".
                            ArrOut1(0) = "0"
                            strRecCrtStatus = "E001"
                        End If
                    ElseIf ArrOut1(0) = "2" Then
                        strRecCrtStatus = "P014"
                        ' Reported to the caller as success, and committed because "2" does not
                        ' set the flag.
                        ArrOut1(0) = "-1"
                    ElseIf ArrOut1(0) = "3" Then
                        strRecCrtStatus = "P007"
                    ElseIf ArrOut1(0) = "4" Then
                        strRecCrtStatus = "V040"
                    ElseIf ArrOut1(0) = "5" Then
                        strRecCrtStatus = "P008"
                    End If        'Checking if record is fetches from the unauth table or not
                    ' Only E001 is sent with the ERROR category; every other code, V040 included,
                    ' goes as "Process".
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strRecCrtStatus, IIf(strRecCrtStatus = "E001", "ERROR", "Process"), objTdll.FNReadResource(strRecCrtStatus, strLang, "MSG"), "")
                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    ' Element 1 always ends as the screen XML with the message, replacing whatever
                    ' the approve or DAL call put there.
                    ArrOut1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    FnSetToDB = ArrOut1


                ' Reject: the archival receives the screen's own XML wrapped in MAINTAG, not a
                ' copy read from the queue as in approve.
                Case "R"
                    strBRSID = strXml
                    strBRSID = "<MAINTAG>" + strBRSID + "</MAINTAG>"
                    objTxn.FuncBeginTransaction(strUnqID)
                    'Calling the toolbox level Reject function for updating the Unauth table
                    'with the reject status
                    ArrOut1 = objApprval.FnReject(strUnqID, strMnuID, strFinalVal, strOprBrID)
                    ' A failed reject sets the flag, but the archival below still runs; the
                    ' rollback at the end undoes both.
                    If ArrOut1(0) = "0" Then
                        strTxnFlg = "Y"
                    End If
                    ''Checking if the Reject is succesful or not
                    ArrOut1 = objDAL.FnSAM_sApprSerMst(strUnqID, strBRSID, strOPRTN)
                    ''Checking if the Archival is succesful or not
                    If ArrOut1(0) = "0" Then
                        strTxnFlg = "Y"
                    End If
                    'If Archival goes on fine( Value = "0")
                    'Then send the Out1 value as "P004" to display the Status message
                    If ArrOut1(0) = "-1" And strTxnFlg <> "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                        ArrOut1(1) = StrErrMsg
                        ArrOut1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        ' Forced to "0" so the caller sees the failure whatever the archival
                        ' returned.
                        ArrOut1(0) = "0"
                        ' If the value return from Archival process is > 0 i.e an
                        ' error code is returned from the Toolbox level then display
                        ' the correponding error code
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                        ArrOut1(1) = StrErrMsg
                        ArrOut1(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    'send back the out value as an array.
                    FnSetToDB = ArrOut1

            End Select

        Catch ex As Exception
            'Any unhandled eror will be trapped here, any need to be notifed
            'to the user about this error kind and can make changes here in
            'Catch. Display the appropriate message to the user in this catch
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)

            Throw
        Finally
            ' Runs on every path, including after the Catch has rolled back and closed.
            objTxn.FuncCloseConnection(strUnqID)
            'do not change this area
        End Try

    End Function
#End Region
#Region "Function DeleteFrmDB --- not used"
    ''' <summary>
    ''' Only serializes the screen XML back, with element (0) "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrDelVal() As String
            ' Three elements, of which 0 and 1 are filled below.
            ReDim arrDelVal(2)
            ''only sample
            'Don't write directly delete function in this function,
            '(Delete Used for press delete act directly)it is not process in unauth
            'Write the Common function in DAL, put this inside the select case using the oprtn tag equal D 
            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            arrDelVal(0) = "-1"
            arrDelVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrDelVal
        Catch ex As Exception

            ' This method does not set strUnqID, so the rollback uses whatever key the last call
            ' on this instance left in the field.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw

        Finally
            'dont change this area, it is mandtory
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
#End Region
#Region "Function FnCallFrmUIEvent"
    ''' <summary>
    ''' Parses the screen XML and returns it re-serialized with "-1", so every control event gets
    ''' its own data back together with any messages raised by the parse.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, _
    ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim dsOut, dsBondetail As DataSet

            dsBondetail = New DataSet
            Dim arrRetVal() As String
            Dim strOverrideErr, strCrtiErr As String
            ReDim arrRetVal(2)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            arrRetVal(0) = "-1"
            arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrRetVal
        Catch
            Throw
        End Try
    End Function
#End Region
#Region "Function Init Page"
    ''' <summary>
    ''' Prepares a new screen: a fresh dataset is parsed and row 0's BrID is preset from the session
    ''' branch, so the Lon_tNachmandate table needs at least one row.
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim arrRetVal() As String
            ReDim arrRetVal(2)
            dsOM = New DataSet

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            dsOM.Tables("Lon_tNachmandate").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            arrRetVal(0) = "-1"
            arrRetVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrRetVal
        Catch
            Throw
        End Try
    End Function
#End Region
#Region "Function Extract Listitem"
    ''' <summary>
    ''' Returns list items as dataset XML rather than a status array. It builds strUnqID itself from
    ''' user, menu and time, since it does not go through FnAsgnXMLToStrVar, then initialises the
    ''' common data layer before asking for the list with empty parameter and output collections.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet
            Dim colParam As New Collection
            Dim colout As Collection
            colout = New Collection

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strUnqID = strMnuID + strUsrID + strLogDt
            'Call the common code to fetch the values from the DB

            objDALBSy.FuncInitComp()
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colout, colParam)

            Return objTdll.FnDSToXML(dsOM)
        Catch
            Throw
        End Try
    End Function
#End Region
#Region "function to take next no. from the sequence"
    ''' <summary>
    ''' Reads the next value of a sequence for a purpose and branch and returns the Value column of
    ''' row 0. When the result table has no rows nothing is returned, so the caller gets Nothing;
    ''' the strUnqID parameter hides the field of the same name.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String)
        Try
            Dim StrCustID As String
            Dim DSAcct, dsOut As DataSet  'Declaring dataset for storing accout details
            DSAcct = New DataSet
            dsOut = New DataSet
            'Fetching the Account detials
            DSAcct = objTdll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, StrBrid))
            If DSAcct.Tables(0).Rows.Count > 0 Then
                StrCustID = DSAcct.Tables(0).Rows(0).Item("Value")
                Return StrCustID
            End If
        Catch
            'throwing error if error occur
            Throw
        Finally
        End Try

    End Function
#End Region
#Region "Function Enable and disable the buttons"
    ''' <summary>
    ''' Writes one row of control-state settings into TBLOMTASK. Without IsNewDataRow the last row
    ''' is overwritten: with 2 rows, index 1 is used. With IsNewDataRow the index moves to 2, and
    ''' since Rows.Count 2 is not above it a new row is added. An empty table with IsNewDataRow
    ''' False gives index -1 and throws.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, _
Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, _
Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, _
Optional ByVal IsNewDataRow As Boolean = False)
        Dim dtrow As DataRow
        Dim intDtRowCount As Integer
        Try

            intDtRowCount = dsTask.Tables("TBLOMTASK").Rows.Count - 1

            If IsNewDataRow Then
                intDtRowCount = intDtRowCount + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= intDtRowCount Then
                    dtrow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(dtrow)
                End If
            End If
            dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("CTLID") = CtlID

            ' An omitted Char option is Chr(0), so passing Chr(0) explicitly also stores ""; the
            ' same holds for the four flags below.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("CLEARCTL") = ""
            End If

            ' VB compares Nothing with a string as an empty string, so an empty FocusToCtlID also
            ' stores "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(intDtRowCount).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        Finally
        End Try
    End Function
#End Region
#Region "FnAssignToDS"
    ''' <summary>
    ''' Adds a string column named ItmName to the first table and writes ItmVal into every row. An
    ''' empty ItmVal leaves the column DBNull, and a column that already exists makes Columns.Add
    ''' throw, which is rethrown.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Dim intDsRow As Integer
        Try

            DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
            For intDsRow = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(intDsRow).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function
#End Region
End Class
End Namespace
