' Converts XML screen messages into a DataSet, reads the session values from the entity
' collection, and routes fetch, save, approve and reject work on an asset record by the operation
' tag. FnFetchFrmDB fills the SAM_tDSAgentMst row from database lookups. FnSetToDB checks the
' record, writes it and its pending (unauthorised) entries inside one transaction, then commits or
' rolls back according to strTxnFlg. All methods share dsOM, ColnEntVar and strUnqID. strUnqID is
' the connection key built by FnAsgnXMLToStrVar, so that call has to come before objTxn opens a
' connection. Each public entry point except FnRtnListItem returns a string array: element 0 holds
' a status, where "-1" is the normal outcome, and element 1 holds the reply XML.
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage

Imports TTDataAccess.FRW
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.Loans_DAL
Imports WELNONO.DAL_CustInfo
Imports WELNONO.BL_CustInfo
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess

Imports Loans_DAL.Loans_DAL_TTUnauth
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace OM_Loans
Public Class OM_FAMVechinsur
#Region "Declaration"

    ''' <summary>
    ''' Screen DataSet shared by every method. Each parse refills or replaces it, and replies are
    ''' serialized from it, so whatever it holds when FuncSetXMLString runs is what goes back to the
    ''' screen.
    ''' </summary>
    Dim dsOM As DataSet
    ''' <summary>
    ''' Entity-variable collections filled by FuncGetXMLString from the message. The screen, user,
    ''' menu, date-time, branch, language and operation tag are all read back from it through
    ''' FnRtnEntColValue. It is also passed to FuncSetXMLString to rebuild each reply.
    ''' </summary>
    Private ColnEntVar() As Collection
  
    Dim strLang As String
    ''' <summary>
    ''' Rollback flag for FnSetToDB. A failing step sets it to "Y", and each save branch ends by
    ''' rolling back on "Y" and committing otherwise. FnSetToDB clears it on entry, so a "Y" left by
    ''' an earlier call does not carry over.
    ''' </summary>
    Dim strTxnFlg As String = "N"
    Dim strKeyID As String
    ''' <summary>
    ''' Record key "BrID|AssetID" built by FnFetchFrmDB. FnSetToDB declares a local with the same
    ''' name, so saves build their own key and leave this field alone.
    ''' </summary>
    Dim strScrMVal As String
    Dim strConn As String
    ''' <summary>
    ''' Message text that FuncAppendMessage extends with a code, a type and the resource text.
    ''' FuncSetXMLString writes it into each reply.
    ''' </summary>
    Private StrErrMsg As String
  
    ''' <summary>
    ''' Schema string handed to every FuncGetXMLString call. It is set only through ScrXmlSchema.
    ''' </summary>
    Private XMLSchema As String
    Private ScrCaptnSchema As String
    ''' <summary>
    ''' Session values copied from the entity collection. strUnqID is menu id, user id and date-time
    ''' joined together; objTxn keys its connection and transaction on it.
    ''' </summary>
    Private strScrID, strUsrID, OprBrID, strOPRTN, strMnuID, strLogDt, strUnqID As String
    ''' <summary>
    ''' Pending-record id read from TBLCONTROLDEF.HDU_PK_ID. The "U" branch of FnFetchFrmDB uses it
    ''' to load the stored copy.
    ''' </summary>
    Private strPKID As String
    Private strBRSID As String
    Private strLyears, strLMon, strLDay, strUYears, strUmon, strUday, strLAmt, strUAmt As String
    Private dsUna As New DataSet
    Private strLper, strUper As String
    Dim strslabdet As String
    Private _ParentMnuId, _ParentScrId, _ParentXML As String

    Dim strOprBrID As String
  

    Private strTName As String

    Dim StrDispFld As String

    Dim strCrtdDtTime As String
    ''' <summary>
    ''' Handles all pending-record work in the save and fetch paths: fetch, insert, update, approve,
    ''' reject and delete. Records are addressed by menu id, the "BrID|AssetID" key and the
    ''' operating branch.
    ''' </summary>
    Dim objApprval As New TTUnAuthorized()
    Dim strBusnsDt As String

    '=============Class Object Declaration=======
    Dim objBSyGen As New clsWELNONOGEN
    Dim objDALBSy As New clsWELNONO
    Dim objDAL As New DAL_FAMVechinsur
    Dim objTxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
    Dim objXMLMsg As New clsXMLMessage
    Dim objBConfg As New CBS_Config

    Dim objSeqGen As New DAComCon_SeqCreator


    Private objUnAuth As New TTUnAuthorized
    Private objDrafts As New DAL_Draft

    Private objTdll As New StrManip
    Dim objbl As New BL_FAMVechinsur

    Dim objDALComm As New clsYrEndRoutine

    Private _ScrXmlSchema As String
    Private _ScrXmlCaption As String

#End Region

#Region "Properties"

    '=============Screen Schema=======
    Public Property ScrXmlSchema() As String
        Get
            ' Reads and writes XMLSchema, so the schema set here governs every later parse in this
            ' class.
            Return XMLSchema
        End Get
        Set(ByVal Value As String)
            XMLSchema = Value
        End Set
    End Property

    '=============Screen Caption Schema=======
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
        Set(ByVal value As String)
            _ParentScrId = value
        End Set
    End Property

    ''' <summary>
    ''' When this is not empty, NC and MC saves also check for a pending record under this menu id
    ''' for the same key. If the fetch returns "0", they insert one carrying ParentXML before
    ''' inserting this screen's own entry.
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
    ''' Payload stored with the parent menu's pending record when NC or MC has to create it.
    ''' </summary>
    Public Property ParentXML() As String
        Get
            Return _ParentXML
        End Get
        Set(ByVal value As String)
            _ParentXML = value
        End Set
    End Property

#End Region

#Region "Procedures"
    ''' <summary>
    ''' Asks the sequence creator to set the next value for strUniqueID and strPurpose and parses
    ''' the XML it returns. When the "Changed" column is not "0", the new "Value" comes back;
    ''' otherwise strCurVal comes back unchanged. For example, Changed "1" with Value "105" returns
    ''' "105", and Changed "0" returns the value passed in.
    ''' </summary>
    Private Function FnSetNextAgentID(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
        Try
            Dim dsTBProc As New DataSet
            Dim dsXMLtoDS As New DataSet
            Dim strCIFIDMax As String
            dsXMLtoDS = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
            If dsXMLtoDS.Tables(0).Rows(0).Item("Changed") <> "0" Then
                strCIFIDMax = dsXMLtoDS.Tables(0).Rows(0).Item("Value")
            Else
                strCIFIDMax = strCurVal
            End If
            Return strCIFIDMax
        Catch
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Re-parses strXML into a new DataSet and loads the session fields from the entity collection.
    ''' It also builds strUnqID and reads the table name and the pending-record id. Every caller
    ''' passes ColnEntVar and dsOM, so this refreshes the shared state.
    ''' </summary>
    Public Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
        Try
            ' DS is ByRef, so the caller's dsOM now points to this freshly parsed DataSet. Edits
            ' the caller made to the old instance are not carried over.
            DS = New DataSet
            Dim dsEnv As New DataSet
            objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
            ' strXML is ByRef, so the caller's message string is replaced by the re-serialized
            ' form.
            strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
            '=============Assgning the XML Message Entity Column to Common Variables=======
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")                '----  SamScreen
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")                '----  Shortname of Login User
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")            '----  Operation Performed
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")                '----  SamScreen
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")

            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")            '----  English US English - Language
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")           '----  Base BranchID
            ' Reads the business date through the Coln parameter instead of the field. Callers
            ' pass ColnEntVar, so both refer to the same collection.
            strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")

            ' Concatenates with no separator. For example, menu "M10", user "abc" and date-time
            ' "T1" give "M10abcT1", the key for every objTxn call that follows.
            strUnqID = strMnuID & strUsrID & strLogDt

            ' DataSet.Tables returns Nothing for a missing name, so reading TableName throws when
            ' SAM_tDSAgentMst is absent. The message therefore has to carry that table.
            strTName = DS.Tables("SAM_tDSAgentMst").TableName

            ' Needs TBLCONTROLDEF with at least one row; an empty table throws on Rows(0).
            strPKID = DS.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

        Catch
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Loads the screen's record for display. It parses the message, opens a connection under
    ''' strUnqID, then fills dsOM by operation tag: "N" reads asset details, "M" reads agent fields
    ''' and the grid, and "U" returns the pending copy. The Finally block closes the connection on
    ''' every path, including the early return in "U".
    ''' </summary>
    Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try

            '=====================Form Related ===============

            Dim strslno As String
            Dim strcardcode As String
            Dim fundID, fildesc, fbrkrID As String
            '========= To Store Retuen Values from Class Objects - Insert and Update Functions.

            Dim arrFormFields() As String '=========Contains the Columns of Main and SubTable for Insert and Update Functions.
            Dim strFrstVal() As String
            Dim strSecVal() As String

            ' Three slots: element 0 takes the status and element 1 the reply XML. The DAL calls
            ' below replace the array with their own results.
            ReDim arrFormFields(2)

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            '=============Assigning the XML Message Structure to Dataset=======

            '=============Assigning the XML Message Entity Column to Common Variables=======
            FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)

            strConn = objBConfg.GetCnStr
            ' The connection is registered under strUnqID. Every DAL call here passes the same
            ' key, and Finally closes it.
            objTxn.FuncCreateConnection(strUnqID, strConn)
            ' Builds the record key from the first row. For example, BrID "B01" and AssetID "A77"
            ' give "B01|A77". The "U" branch passes this key to FnReturnRecStatusEnt.
            strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows.Item(0)("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows.Item(0)("AssetID")
            Select Case strOPRTN
                ' Looks up the asset by branch and AssetID. Columns are copied only when the DAL
                ' returns "-1" and at least one row; otherwise the row goes back as the screen
                ' sent it.
                Case "N"
                    Dim aName As String
                    Dim bName As String
                    Dim achdrID As String
                    Dim achildID As String
                    '=============Assigning the XML Message Entity Column to Common Variables=======
                    achdrID = dsOM.Tables("SAM_tDSAgentMst").Rows.Item(0)("AssetID")
                    bName = dsOM.Tables("SAM_tDSAgentMst").Rows.Item(0)("BrID")
                    Dim dsur As New DataSet
                    Dim dscha As New DataSet
                    Dim dshld As New DataSet

                    arrFormFields = objDAL.FnGetFAMdetails(strUnqID, bName, achdrID)
                    If arrFormFields(0) = "-1" Then
                        dscha = objTdll.FnXMLToDS(arrFormFields(1))
                        If dscha.Tables.Count > 0 Then
                            If dscha.Tables(0).Rows.Count > 0 Then
                                ' Source and target column names differ in places, for example
                                ' Assetname to AssetName and Datofpur to DOFPUR. A renamed column
                                ' on either side breaks only that line.
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AssetName") = dscha.Tables(0).Rows(0)("Assetname")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("DOFPUR") = dscha.Tables(0).Rows(0)("Datofpur")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("OCP") = dscha.Tables(0).Rows(0)("OCP")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Typeofvec") = dscha.Tables(0).Rows(0)("Typeofvehicle")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("VGN") = dscha.Tables(0).Rows(0)("VGN")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Chasisno") = dscha.Tables(0).Rows(0)("Chasisno")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Engineno") = dscha.Tables(0).Rows(0)("Engineno")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Insur") = dscha.Tables(0).Rows(0)("Insur")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Insurfrom") = dscha.Tables(0).Rows(0)("Insurfrom")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Insurto") = dscha.Tables(0).Rows(0)("Insurto")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("DOFREN") = dscha.Tables(0).Rows(0)("DOFREN")
                            End If
                        End If
                    End If
                ' Looks up by the AgentID already on the screen row and copies the agent fields.
                ' The grid rows are then loaded in a second call.
                Case "M"
                    Dim adsName As String
                    Dim dsldsachld As New DataSet
                    Dim dsldsachhld As New DataSet
                    Dim dsldsahld As New DataSet
                    adsName = dsOM.Tables("SAM_tDSAgentMst").Rows.Item(0)("AgentID")

                    arrFormFields = objDAL.FnGetDSAField(strUnqID, adsName)

                    If arrFormFields(0) = "-1" Then
                        dsldsahld = objTdll.FnXMLToDS(arrFormFields(1))
                        If dsldsahld.Tables.Count > 0 Then
                            If dsldsahld.Tables(0).Rows.Count > 0 Then
                                ' AgentID is overwritten with the value the database returns for
                                ' the same id.
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentID") = dsldsahld.Tables(0).Rows(0)("AgentID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentName") = dsldsahld.Tables(0).Rows(0)("AgentName")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("DOB") = dsldsahld.Tables(0).Rows(0)("DOB")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("PAN") = dsldsahld.Tables(0).Rows(0)("PAN")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AgentStatus") = dsldsahld.Tables(0).Rows(0)("AgentStatus")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Addr1") = dsldsahld.Tables(0).Rows(0)("Addr1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Addr2") = dsldsahld.Tables(0).Rows(0)("Addr2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Addr3") = dsldsahld.Tables(0).Rows(0)("Addr3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("JoinDate") = dsldsahld.Tables(0).Rows(0)("Joindt")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("ExpiryDate") = dsldsahld.Tables(0).Rows(0)("ExpiryDt")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("TDSLimit") = dsldsahld.Tables(0).Rows(0)("TDSLimit")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("TDSRate") = dsldsahld.Tables(0).Rows(0)("TDSRate")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("ConstiCode") = dsldsahld.Tables(0).Rows(0)("ConstiCode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY1") = dsldsahld.Tables(0).Rows(0)("FY1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY2") = dsldsahld.Tables(0).Rows(0)("FY2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY3") = dsldsahld.Tables(0).Rows(0)("FY3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY4") = dsldsahld.Tables(0).Rows(0)("FY4")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY6") = dsldsahld.Tables(0).Rows(0)("FY6")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("FY5") = dsldsahld.Tables(0).Rows(0)("FY5")


                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("LFName") = dsldsahld.Tables(0).Rows(0)("LFName")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("State") = dsldsahld.Tables(0).Rows(0)("State")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Pincode") = dsldsahld.Tables(0).Rows(0)("Pincode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Mobile") = dsldsahld.Tables(0).Rows(0)("Mobile")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Fax") = dsldsahld.Tables(0).Rows(0)("Fax")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Email") = dsldsahld.Tables(0).Rows(0)("Email")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Bank") = dsldsahld.Tables(0).Rows(0)("Bank")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Branch") = dsldsahld.Tables(0).Rows(0)("Branch")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Account") = dsldsahld.Tables(0).Rows(0)("Account")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Residential") = dsldsahld.Tables(0).Rows(0)("Residential")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("City") = dsldsahld.Tables(0).Rows(0)("City")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("ProofID") = dsldsahld.Tables(0).Rows(0)("ProofID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resAddr1") = dsldsahld.Tables(0).Rows(0)("ResAdd1")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resAddr2") = dsldsahld.Tables(0).Rows(0)("ResAdd2")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resAddr3") = dsldsahld.Tables(0).Rows(0)("ResAdd3")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Adharno") = dsldsahld.Tables(0).Rows(0)("ADHARNo")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resCity") = dsldsahld.Tables(0).Rows(0)("ResCity")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resState") = dsldsahld.Tables(0).Rows(0)("ResState")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("resPincode") = dsldsahld.Tables(0).Rows(0)("ResPincode")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Residential1") = dsldsahld.Tables(0).Rows(0)("AddresProof")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("AddrProofID") = dsldsahld.Tables(0).Rows(0)("AddresProofID")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Tdsapplic") = dsldsahld.Tables(0).Rows(0)("TDSAppicable")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Gstapplic") = dsldsahld.Tables(0).Rows(0)("GSTApplicable")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("GSTNO") = dsldsahld.Tables(0).Rows(0)("GSTNO")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("Tenure") = dsldsahld.Tables(0).Rows(0)("Tenure")
                                dsOM.Tables("SAM_tDSAgentMst").Rows(0)("enrollno") = dsldsahld.Tables(0).Rows(0)("EnrollNo")
                            End If
                        End If


                    End If

                    ' Reuses arrFormFields for the grid query. When the grid query does not return
                    ' "-1", DSADet_GrdXml keeps whatever the screen sent.
                    arrFormFields = objDAL.FuncSelDSA_GRD(strUnqID, adsName)
                    If arrFormFields(0) = "-1" Then
                        dsldsahld = objTdll.FnXMLToDS(arrFormFields(1))
                        ' Renames the DataSet and its table so the grid XML carries NewDataSet and
                        ' ITEMDET names. FnXMLInAttrFrmt then serializes it in attribute form into
                        ' DSADet_GrdXml.
                        dsldsahld.DataSetName = "NewDataSet"
                        dsldsahld.Tables(0).TableName = "ITEMDET"
                        dsOM.Tables("SAM_tDSAgentMst").Rows(0)("DSADet_GrdXml") = objTdll.FnXMLInAttrFrmt(dsldsahld)

                    End If
                ' Loads the pending record by strPKID. Its stored message sits in the first column
                ' of the first row and is parsed into dsOMnw. The reply is built from dsOMnw, not
                ' from dsOM.
                Case "U"

                    Dim dsunA As New DataSet
                    Dim dsOMnw As New DataSet
                    arrFormFields = objApprval.FnGETUnAuth(strUnqID, strPKID)
                    dsunA = objTdll.FnXMLToDS(arrFormFields(1))
                    dsOMnw = objTdll.FnXMLToDS(dsunA.Tables(0).Rows(0)(0))
                    ' Called with the entity collection and the record key before the reply is
                    ' serialized, so any changes it makes to ColnEntVar reach the screen.
                    objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                    arrFormFields(0) = "-1"
                    arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOMnw, StrErrMsg)
                    ' Returns before the shared reply below; Finally still closes the connection.
                    Return arrFormFields
            End Select
            ' Shared exit for "N", "M" and any unmatched tag. Element 0 is forced to "-1" whatever
            ' the lookups returned.
            arrFormFields(0) = "-1"
            arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return arrFormFields
        Catch
            Throw

        Finally

            ' Closes the connection opened above on every exit, including exceptions.
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Saves the screen's record for the operation tag. NC creates the record, MC stages a change,
    ''' A approves a pending entry and R rejects one. Each branch runs its database steps in one
    ''' transaction and uses strTxnFlg to choose commit or rollback. It returns element 0 as the
    ''' status and element 1 as the reply XML with the appended message.
    ''' </summary>
    Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
        Try
            Dim arrFormFields() As String
            Dim strSegID As String
            '============To Store Retuen Values from Class Objects - Insert and Update Functions.
            Dim strFrstVal() As String
            Dim strSecVal() As String
            Dim arrParam As String
            Dim pnremail As String
            Dim strQRslt, strErrType As String
            Dim chkBridStatus() As String
            Dim bchkBrid As Boolean
            Dim strCode As String
            Dim mssgno As String
            Dim context As String
            Dim brid As String
            Dim pnremailid As String
            Dim MnuID As String
            Dim blrtchk As String
            Dim strScrMVal As String
            Dim blClsPnr As Boolean
            Dim success As Boolean

            Dim finaleffect As String

            ' Three-element arrays. Several calls below replace them with the DAL's own arrays,
            ' and element 1 is then overwritten with the reply.
            ReDim chkBridStatus(2)
            ReDim arrFormFields(2)
            ReDim strFrstVal(2)
            ReDim strSecVal(2)
            ' Clears the rollback flag so only failures from this call can trigger a rollback.
            strTxnFlg = ""

            '=============Assigning the XML Message Entity Column to Common Variables=======
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Session values from the first parse. FnAsgnXMLToStrVar reads the same values again
            ' just below.
            strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")                '----  SamScreen
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")                '----  Shortname of Login User
            strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")            '----  Operation Performed
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")                '----  SamScreen
            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")            '----  English US English - Language
            strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")            '----  Base BranchID

            ' BrID is taken from the first parse, before FnAsgnXMLToStrVar replaces dsOM.
            brid = dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID")
            ' Sets strUnqID and re-serializes strXml. The next parse and serialization refill
            ' dsOM, so the MAINTAG payloads below and arrParam are built from the same data.
            FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            strConn = objBConfg.GetCnStr
            ' The connection is opened under strUnqID. Both Catch and Finally close it.
            objTxn.FuncCreateConnection(strUnqID, strConn)

            ' Local record key "BrID|AssetID" that addresses every pending-record call in this
            ' method.
            strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows.Item(0)("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows.Item(0)("AssetID")
            Dim strXml1 As String
            Dim dsXML As DataSet
            ' A tag other than NC, MC, A or R falls out of the Select with no Return, so the
            ' function yields Nothing.
            Select Case strOPRTN
                Case "NC"
                    StrDispFld = strUsrID
                    ' Snapshot of the screen DataSet as XML. This is the payload stored in the
                    ' pending record for this menu.
                    arrParam = objTdll.FnDSToXML(dsOM)
                    ' The screen XML, its values still escaped, is wrapped in a single MAINTAG
                    ' root for the database calls.
                    strXml1 = strXml
                    strXml1 = "<MAINTAG>" & strXml1 & "</MAINTAG>"
                    ' Branch check on the wrapped message; "-1" lets the save go ahead.
                    chkBridStatus = objDAL.FnSAM_sChkBrid(strUnqID, strXml1)
                    ' If any of VGN, Chasisno or Engineno is an empty string, the status is set to
                    ' "-2". The reply then carries V002 from here and V012 from the else branch
                    ' below, and nothing is written.
                    If dsOM.Tables(0).Rows(0)("VGN") = "" Or dsOM.Tables(0).Rows(0)("Chasisno") = "" Or dsOM.Tables(0).Rows(0)("Engineno") = "" Then
                        strCode = "Fill the Mandatory fields"
                        context = clsXMLMessage.FnAssgnMsgParam(strCode, objTdll.FNReadResource("V002", strLang))
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "ERROR", strCode)
                        chkBridStatus(0) = "-2"
                    End If
                    If chkBridStatus(0) = "-1" Then
                        ' Duplicate check. "-1" leads to the insert; any other result takes the
                        ' "already exists" branch, which reads a Msg value from strSecVal(1).
                        strSecVal = objDAL.FnSAM_sDSAChkExists(strUnqID, strXml1)
                        If strSecVal(0) = "-1" Then
                            ' The transaction begins only after both checks pass, so the rejection
                            ' paths have nothing to roll back.
                            objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                            ' Record insert. Any status other than "-1" rolls back and returns at
                            ' once with message 91; Finally still closes the connection.
                            chkBridStatus = objDAL.FnSAM_sInsDSAgentDetls(strUnqID, strXml1)
                            If Not chkBridStatus(0) = "-1" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang))
                                chkBridStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                Return chkBridStatus
                            End If

                            ' With a parent menu set, the parent pending record is looked up
                            ' first. When it is missing ("0"), the parent entry is inserted and
                            ' the child entry follows only if that insert returned "-1". When the
                            ' parent record exists, only the child entry is inserted.
                            If _ParentMnuId <> "" Then
                                chkBridStatus = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                If chkBridStatus(0) = "0" Then
                                    ' Insert New Login User Data into UnAuthorised Table.
                                    chkBridStatus = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                                        , _ParentXML)
                                    If chkBridStatus(0) = "-1" Then
                                        chkBridStatus = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                                        , arrParam)

                                        ' In this branch any insert result other than "-1" sets
                                        ' the rollback flag.
                                        If Not chkBridStatus(0) = "-1" Then
                                            pnremailid = "0"
                                            strTxnFlg = "Y"
                                        End If
                                    Else
                                        ' The parent insert did not return "-1", so the child
                                        ' insert is skipped and the whole save rolls back.
                                        pnremailid = "0"
                                        strTxnFlg = "Y"
                                    End If
                                Else
                                    chkBridStatus = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                                        , arrParam)
                                    If Not chkBridStatus(0) = "-1" Then
                                        pnremailid = "0"
                                        strTxnFlg = "Y"

                                    End If
                                End If
                            Else
                                '  Insert New Login User Data into UnAuthorised Table.
                                chkBridStatus = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                            , arrParam)
                                If Not chkBridStatus(0) = "-1" Then
                                    pnremailid = "0"
                                    strTxnFlg = "Y"

                                End If
                            End If
                            ' One outcome for the record insert and the pending inserts together:
                            ' E001 with rollback, or P006 with commit.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang))
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang))
                            End If
                            chkBridStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ' Duplicate found. The Msg column of the returned XML is inserted into
                            ' the message text, and nothing is written.
                            dsXML = objTdll.FnXMLToDS(strSecVal(1))
                            mssgno = dsXML.Tables(0).Rows(0)("Msg")
                            strCode = "Data. Agent Already Exists in the Branch " & " " & mssgno & " " & " Kindly Add As SubBranch in the Respective Branch"
                            context = clsXMLMessage.FnAssgnMsgParam(strCode, objTdll.FNReadResource("V002", strLang))
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", context)
                            chkBridStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                        End If
                    Else
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang))
                        chkBridStatus(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    ' Element 0 is whatever the last call left there. For example, a successful
                    ' insert path ends with the status of the last FnInsertUnAuth.
                    Return chkBridStatus
                ' Stages a change as a pending record. The branch check and approval check come
                ' first; then the existing pending record for the key is updated, or a new one is
                ' inserted, with the same parent-menu handling as NC.
                Case "MC"

                    StrDispFld = strUsrID
                    strXml1 = strXml
                    strXml1 = "<MAINTAG>" & strXml1 & "</MAINTAG>"
                    arrFormFields = objDAL.FnSAM_sChkBrid(strUnqID, strXml1)
                    If arrFormFields(0) = "-1" Then
                        ' The transaction opens before FnChkApprv, so the "0" rejection path has
                        ' to roll it back.
                        objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                        ' "0" from the approval check rolls back at once and replies with E001.
                        arrFormFields = objApprval.FnChkApprv(strUnqID, strMnuID)
                        If arrFormFields(0) = "0" Then
                            strTxnFlg = "Y"
                            objTxn.FuncRollbackTransaction(strUnqID)
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang))
                            arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            arrParam = objTdll.FnDSToXML(dsOM)

                            chkBridStatus = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If arrFormFields(0) = "0" Then
                                strTxnFlg = "Y"
                            End If
                            ' "0" from the fetch means no pending record exists for the key yet,
                            ' so a new entry is inserted. Otherwise the existing entry's payload
                            ' is replaced with arrParam through FnUpdateUnAuth.
                            If chkBridStatus(0) = "0" Then
                                If _ParentMnuId <> "" Then
                                    arrFormFields = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                    If arrFormFields(0) = "0" Then
                                        arrFormFields = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                                        , _ParentXML)
                                        ' In MC only a "0" result sets the rollback flag; any
                                        ' other status lets the save continue.
                                        If arrFormFields(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If
                                        If arrFormFields(0) = "-1" Then
                                            arrFormFields = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                                        , arrParam)
                                            If arrFormFields(0) = "0" Then
                                                strTxnFlg = "Y"
                                            End If
                                        End If
                                    Else
                                        '  Insert New Login User Data into UnAuthorised Table.
                                        arrFormFields = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                                        , arrParam)
                                        If arrFormFields(0) = "0" Then
                                            strTxnFlg = "Y"
                                        End If

                                    End If

                                Else
                                    '  Insert New Login User Data into UnAuthorised Table.
                                    arrFormFields = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt _
                                                                    , arrParam)
                                    If arrFormFields(0) = "0" Then
                                        strTxnFlg = "Y"
                                    End If


                                End If
                            Else
                                arrFormFields = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, arrParam, strUsrID, strLogDt)
                                If arrFormFields(0) = "0" Then
                                    strTxnFlg = "Y"
                                End If
                            End If

                            ' The P001 or E001 outcome follows the rollback flag: no failure above
                            ' gives P001, anything else gives E001.
                            If strTxnFlg <> "Y" Then
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang))
                                arrFormFields(1) = StrErrMsg
                                arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                ' Element 0 becomes "-1" only on success. On failure it keeps the
                                ' status of the last pending-record call.
                                arrFormFields(0) = "-1"
                            Else
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang))
                                arrFormFields(1) = StrErrMsg
                                arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                            ' The commit or rollback runs after the reply is built, so the message
                            ' chosen above always matches the transaction outcome.
                            If strTxnFlg = "Y" Then
                                objTxn.FuncRollbackTransaction(strUnqID)
                            Else
                                objTxn.FuncCommitTransaction(strUnqID)
                            End If
                        End If
                    Else
                        ' The branch check failed before any transaction began; the reply carries
                        ' V012 only.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang))
                        arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If
                    Return arrFormFields
                ' Approves the pending entry for the key. On "1", the stored copy is applied to
                ' the record and the pending entry is deleted. Any other result maps to a message
                ' code without writing the record.
                Case "A"
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    arrFormFields = objApprval.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                    ' Every result other than "1" or "2" sets the rollback flag. For example, "3"
                    ' gives P007 and the transaction is rolled back.
                    If Not (arrFormFields(0) = "1") And Not (arrFormFields(0) = "2") Then
                        strTxnFlg = "Y"
                    End If
                    If arrFormFields(0) = "1" Then

                        Dim dsunA As New DataSet
                        Dim dsOMnw As New DataSet
                        ' The stored message sits in the first column of the first row of the
                        ' approval result. dsOM is replaced by a copy of it, so the update and the
                        ' reply both use the pending values, not what the screen sent.
                        dsunA = objTdll.FnXMLToDS(arrFormFields(1))
                        dsOMnw = objTdll.FnXMLToDS(dsunA.Tables(0).Rows(0)(0))
                        dsOM = dsOMnw.Copy
                        strXml1 = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        strXml1 = "<MAINTAG>" & strXml1 & "</MAINTAG>"


                        ' The update is driven by strXml1, rebuilt above from the stored pending
                        ' copy, which also feeds the reply.
                        arrFormFields = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strXml1, strOPRTN)

                        ' Update status "0" marks a failure; the pending entry is still deleted,
                        ' and the flag decides the outcome.
                        If arrFormFields(0) = "0" Then
                            strTxnFlg = "Y"
                        End If

                        ' Removes the pending entry after the update. Both steps share the
                        ' transaction, so a rollback restores both.
                        arrFormFields = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If arrFormFields(0) = "0" Then
                            strTxnFlg = "Y"
                        End If
                        ' P003 needs the delete to return "-1" and no earlier failure. Otherwise
                        ' element 0 is forced to "0" and the message is E001.
                        If arrFormFields(0) = "-1" And strTxnFlg <> "Y" Then
                            strErrType = "P003"
                        Else
                            arrFormFields(0) = "0"
                            strErrType = "E001"
                        End If
                    Else
                        If arrFormFields(0) = "2" Then 'Already deleted by some other login user
                            strErrType = "P014"
                            arrFormFields(0) = "-1"
                        ElseIf arrFormFields(0) = "3" Then
                            strErrType = "P007" 'Same user who inserted cannot approve
                        ElseIf arrFormFields(0) = "4" Then
                            strErrType = "V040" 'Change will not be effective
                        ElseIf arrFormFields(0) = "5" Then
                            strErrType = "P008" 'Cannot change the same maker
                        Else
                            strErrType = "E001"
                        End If
                    End If
                    ' The message type is "ERROR" only for E001; every other code, including P007,
                    ' V040 and P008, is sent as "Process".
                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, strErrType, IIf(strErrType = "E001", "ERROR", "Process"), objTdll.FNReadResource(strErrType, strLang))
                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If

                    arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Return arrFormFields
                ' Rejects the pending entry and then updates the record with the current screen
                ' message and tag "R". Both run in one transaction.
                Case "R"
                    strXml1 = strXml
                    strXml1 = "<MAINTAG>" & strXml1 & "</MAINTAG>"
                    objTxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    ' A "0" from the reject sets the flag. The update still runs, and the rollback
                    ' later undoes both.
                    arrFormFields = objApprval.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                    If arrFormFields(0) = "0" Then
                        strTxnFlg = "Y"
                    End If
                    ' arrFormFields is replaced here, so the status in element 0 comes from the
                    ' update. The reject's status only survives through strTxnFlg.
                    arrFormFields = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strXml1, strOPRTN)
                    If arrFormFields(0) = "0" Then
                        strTxnFlg = "Y"
                    End If

                    ' The P004 or E001 message depends on the result of the record update and of
                    ' the reject call.
                    If arrFormFields(0) = "-1" And strTxnFlg <> "Y" Then
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang))
                        arrFormFields(1) = StrErrMsg
                        arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    Else
                        arrFormFields(0) = "0"
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang))
                        arrFormFields(1) = StrErrMsg
                        arrFormFields(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                    End If

                    ' As in the other branches, the transaction ends after the reply is built.
                    If strTxnFlg = "Y" Then
                        objTxn.FuncRollbackTransaction(strUnqID)
                    Else
                        objTxn.FuncCommitTransaction(strUnqID)
                    End If
                    Return arrFormFields
            End Select
        Catch ex As Exception
            ' Rolls back any open transaction under strUnqID before rethrowing. The close here
            ' runs again in Finally.
            objTxn.FuncRollbackTransaction(strUnqID)
            objTxn.FuncCloseConnection(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try
    End Function
    ''' <summary>
    ''' Does no database work and only echoes the message back, with element 0 "-1".
    ''' </summary>
    Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try


            Dim strFrstVal() As String


            '============To Store Retuen Values from Class Objects - Insert and Update Functions.

            ReDim strFrstVal(2)


            '=============Assigning the XML Message Structure to Dataset=======

            objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            strFrstVal(0) = "-1"
            strFrstVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFrstVal
        Catch ex As Exception
            ' This method never sets strUnqID, so the rollback and close act on the key left by an
            ' earlier call on this instance.
            objTxn.FuncRollbackTransaction(strUnqID)
            Throw
        Finally
            objTxn.FuncCloseConnection(strUnqID)
        End Try

    End Function
    ''' <summary>
    ''' Parses the message and returns it re-serialized with element 0 "-1". The Ctrl and EventName
    ''' values do not change the result.
    ''' </summary>
    Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim ds As New DataSet
            Dim strFrstVal() As String
            Dim a1 As String
            '=============Assigning the XML Message Structure to Dataset=======

            ReDim strFrstVal(2)
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '---- Returning the Updated Dataset into XML string format from the ITP Function.

            strFrstVal(0) = "-1"
            strFrstVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFrstVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Starts a fresh DataSet, parses the opening message and copies the branch id from the entity
    ''' collection into BrID. The reply is returned with element 0 "-1".
    ''' </summary>
    Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
        Try
            Dim strFrstVal() As String
            ReDim strFrstVal(2)
            dsOM = New DataSet
            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
            ' Needs SAM_tDSAgentMst with at least one row; Rows(0) throws on an empty table.
            dsOM.Tables("SAM_tDSAgentMst").Rows(0)("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
            strFrstVal(0) = "-1"
            strFrstVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
            Return strFrstVal
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills a list for the given purpose and returns the result DataSet as XML. Unlike the other
    ''' entry points, it returns a plain string rather than a status array.
    ''' </summary>
    Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
        Try
            dsOM = New DataSet

            Dim ColInParam As New Collection
            Dim ColNames As New Collection
            '=============Assigning the XML Message Structure to Dataset=======

            objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

            '=============Assigning the XML Message Entity Column to Common Variables=======
            strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")            '----  Shortname of Login User
            strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")            '----  SamScreen

            strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
            ' Builds strUnqID in the same way as FnAsgnXMLToStrVar, without reading the other
            ' session values. This method opens no objTxn connection itself.
            strUnqID = strMnuID & strUsrID & strLogDt
            objDALBSy.FuncInitComp()
            ' Empty parameter and name collections are passed, so only purpose and strUnqID select
            ' the list. dsOM is replaced by the returned DataSet.
            dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, ColInParam, ColNames)

            Return objTdll.FnDSToXML(dsOM)
        Catch
            Throw
        End Try


    End Function

    ''' <summary>
    ''' Asks the sequence creator for the next value for the purpose and branch, and returns the
    ''' "Value" column of the first row.
    ''' </summary>
    Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String)
        Try
            Dim dsXMLtoDS As New DataSet
            Dim dsTBMaxVal As New DataSet
            Dim strMaxVal As String
            dsXMLtoDS = objTdll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, StrBrid))
            ' With no rows, the function leaves Try without a Return and yields Nothing.
            If dsXMLtoDS.Tables(0).Rows.Count > 0 Then
                strMaxVal = dsXMLtoDS.Tables(0).Rows(0).Item("Value")
                Return strMaxVal
            End If
        Catch
            Throw

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Writes one control-state row into TBLOMTASK: control id, enable, visible, read-only,
    ''' row-hide, clear flag and focus target. Each flag not supplied is written as an empty string.
    ''' dsTask is ByRef, and its TBLOMTASK table has to exist with these columns.
    ''' </summary>
    Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
        Try
            ' Targets the last row. For example, with 2 rows, index is 1; IsNewDataRow makes it 2,
            ' and since Count 2 <= 2 a row is added. With IsNewDataRow False and an empty table,
            ' index is -1 and Rows(-1) throws.
            Dim index As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
            If IsNewDataRow = True Then
                index = index + 1
                If dsTask.Tables("TBLOMTASK").Rows.Count <= index Then
                    Dim rowTask As DataRow = dsTask.Tables("TBLOMTASK").NewRow()
                    dsTask.Tables("TBLOMTASK").Rows.Add(rowTask)
                End If
            End If

            dsTask.Tables("TBLOMTASK").Rows(index).Item("CTLID") = CtlID
            ' An omitted Char parameter defaults to Nothing, which is Chr(0). Comparing against
            ' Nothing therefore tells an omitted flag from a supplied one.
            If yRnEnable <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(index).Item("ENABLE") = yRnEnable
            Else
                dsTask.Tables("TBLOMTASK").Rows(index).Item("ENABLE") = ""
            End If

            If yRnVisible <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(index).Item("VISIBLE") = yRnVisible
            Else
                dsTask.Tables("TBLOMTASK").Rows(index).Item("VISIBLE") = ""
            End If

            If yRnReadOnly <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(index).Item("READONLY") = yRnReadOnly
            Else
                dsTask.Tables("TBLOMTASK").Rows(index).Item("READONLY") = ""
            End If

            If yRnRowHide <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(index).Item("ROWHIDE") = yRnRowHide
            Else
                dsTask.Tables("TBLOMTASK").Rows(index).Item("ROWHIDE") = ""
            End If

            If yRnClearCtl <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(index).Item("CLEARCTL") = yRnClearCtl
            Else
                dsTask.Tables("TBLOMTASK").Rows(index).Item("CLEARCTL") = ""
            End If

            ' For strings, VB treats Nothing and "" as equal, so an empty focus id is also written
            ' as "".
            If FocusToCtlID <> Nothing Then
                dsTask.Tables("TBLOMTASK").Rows(index).Item("FOCUSTOCTRL") = FocusToCtlID
            Else
                dsTask.Tables("TBLOMTASK").Rows(index).Item("FOCUSTOCTRL") = ""
            End If
        Catch
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Adds a string column named ItmName to the first table and sets it to ItmVal in every row. An
    ''' empty ItmVal leaves the new column DBNull in each row.
    ''' </summary>
    Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
        Try
            Dim i As Integer
            ' Columns.Add throws when a column with this name already exists, so each call needs a
            ' new name.
            DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
            For i = 0 To DSet.Tables(0).Rows.Count - 1
                If ItmVal <> "" Then
                    DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                End If
            Next
        Catch
            Throw
        End Try
    End Function

#End Region

End Class
End Namespace
