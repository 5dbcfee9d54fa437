' Back-end logic for one entry screen that records insurance details against a loan file and
' passes changes through an approval queue. Most public methods take the screen's XML, parse it
' with the ScrXmlSchema schema into the shared dsOM dataset and ColnEntVar context collection, and
' return a two-slot string array: slot 0 holds a status code, where "-1" marks success, and slot 1
' holds the screen XML re-serialized with any appended messages. FnSetToDB drives the save path:
' new (NC) and modify (MC) requests queue the record in the unauthorized store, keyed by branch
' and file number, and approve (A) and reject (R) settle that queued entry and update the main
' table. FnFetchFrmDB reads a record back, and in mode U it reads the queued copy. Connections and
' transactions are held by objTxn under strUnqID, which is built from menu, user and log time, so
' the context fields must be loaded before any database call. All of these steps share instance
' fields within one call.
Imports System.Transactions
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTClsLib
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTDeveloper
Imports OM_Reports.BLReport
Imports WELNONO.WELNONO_TABLES
Imports WELNONO.WELNONOGEN
Imports WELNONO.WELNONO.CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONO.Reports


Namespace OM_Loans
    Public Class OM_UL_InsuranceDet_Add


        ''' <summary>
        ''' Screen dataset filled by each FuncGetXMLString call; methods read the record being
        ''' edited from row 0 of its SAM_tDSAgentMst table.
        ''' </summary>
        Private dsOM As DataSet
        ''' <summary>
        ''' Request context entries such as evUsrId, evMnuId and evOprtnTag, read by key through
        ''' FnRtnEntColValue.
        ''' </summary>
        Private ColnEntVar As Microsoft.VisualBasic.Collection()
        Private strLang As String
        ''' <summary>
        ''' Set to "Y" when a step of a save fails; FnSetToDB rolls back instead of committing
        ''' whenever it holds "Y".
        ''' </summary>
        Private strTxnFlg As String = "N"
        Private strKeyID As String
        Private strScrMVal As String
        Private strConn As String
        Private StrErrMsg As String
        Private XMLSchema As String
        Private ScrCaptnSchema As String
        Private strScrID As String
        Private strUsrID As String
        Private OprBrID As String
        Private strOPRTN As String
        Private strMnuID As String
        Private strLogDt As String
        ''' <summary>
        ''' Key for the connection and transaction held by objTxn; every begin, commit, rollback and
        ''' close call must pass the same value that opened the connection.
        ''' </summary>
        Private strUnqID As String
        ''' <summary>
        ''' Filled from TBLCONTROLDEF in FnAsgnXMLToStrVar; FnFetchFrmDB mode U passes it to
        ''' FnGETUnAuth to locate the pending record.
        ''' </summary>
        Private strPKID As String
        Private strBRSID As String
        Private strLyears As String
        Private strLMon As String
        Private strLDay As String
        Private strUYears As String
        Private strUmon As String
        Private strUday As String
        Private strLAmt As String
        Private strUAmt As String
        Private dsUna As New DataSet
        Private strLper As String
        Private strUper As String
        Private strslabdet As String
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        Private strOprBrID As String
        Private strTName As String
        Private StrDispFld As String
        Private strCrtdDtTime As String
        ''' <summary>
        ''' Every unauthorized-queue call in this class (fetch, insert, update, approve, reject,
        ''' delete, read by key) goes through this instance.
        ''' </summary>
        Private objApprval As New TTUnAuthorized
        Private strBusnsDt As String

        Private objBSyGen As New WELNONOGEN.clsWELNONOGEN
        Private objDALBSy As New DAL_WELNONO.clsWELNONO
        Private objDAL As New Loans_DAL.DAL_UL_InsuranceDet_Add
        Private objTxn As New DAComCon
        Private objXMLMsg As New clsXMLMessage
        Private objBConfg As New CBS_Config
        Private objSeqGen As New DAComCon_SeqCreator
        Private objUnAuth As New TTUnAuthorized
        Private objDrafts As New DAL_Draft
        Private objTdll As New StrManip
        Private objDALComm As New clsYrEndRoutine

        ''' <summary>
        ''' Schema passed to every FuncGetXMLString call in this class, so it must be set before any
        ''' public method is called.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return XMLSchema
            End Get
            Set(XMLSch As String)
                XMLSchema = XMLSch
            End Set
        End Property

        ''' <summary>
        ''' Caption XML searched in NC mode for the FileNumber label used in the renumbering
        ''' message.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return ScrCaptnSchema
            End Get
            Set(CptnSch As String)
                ScrCaptnSchema = CptnSch
            End Set
        End Property

        Public Property ParentScrId() As String
            Get
                ParentScrId = _ParentScrId

            End Get
            Set(value As String)
                _ParentScrId = value
            End Set
        End Property

        ''' <summary>
        ''' When non-empty, NC and MC saves also queue the parent screen's record (ParentXML) under
        ''' this menu ID, unless one is already pending for the same key.
        ''' </summary>
        Public Property ParentMnuId() As String
            Get
                ParentMnuId = _ParentMnuId
            End Get
            Set(value As String)
                _ParentMnuId = value
            End Set
        End Property

        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(value As String)
                _ParentXML = value
            End Set
        End Property

        ''' <summary>
        ''' Asks the sequence generator to advance the counter for strPurpose in branch strBrID,
        ''' starting from strCurVal. When the reply's first row has Changed other than "0", its
        ''' Value replaces the current one; otherwise strCurVal is returned as is. Example: current
        ''' "100", reply Changed "1" and Value "101" gives "101"; reply Changed "0" gives "100".
        ''' </summary>
        Private Function FnSetNextAgentID(ByVal strUniqueID As String, _
                                         ByVal strCurVal As String, _
                                         ByVal strPurpose As String, _
                                         Optional ByVal strBrID As String = "")

            Try
                Dim dsTemp As New DataSet
                Dim dsTemp1 As New DataSet
                Dim strNextVal As String
                dsTemp1 = objTdll.FnXMLToDS(objSeqGen.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID), "")
                If dsTemp1.Tables(0).Rows(0).Item("Changed") <> "0" Then
                    strNextVal = dsTemp1.Tables(0).Rows(0).Item("Value")
                Else
                    strNextVal = strCurVal
                End If
                Return strNextVal
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Parses strXML into Coln and a fresh DS, writes the re-serialized form back through the
        ''' ByRef strXML, and then loads the context fields. Those fields are read from the
        ''' ColnEntVar field and not from the Coln argument, so callers pass ColnEntVar as Coln for
        ''' the two to agree.
        ''' </summary>
        Public Function FnAsgnXMLToStrVar(ByRef strXML As String, ByRef Coln As Microsoft.VisualBasic.Collection(), _
                                       ByRef DS As DataSet)

            Try
                DS = New DataSet
                Dim dsTemp As DataSet = New DataSet
                objXMLMsg.FuncGetXMLString(strXML, Coln, DS, StrErrMsg, XMLSchema)
                strXML = objXMLMsg.FuncSetXMLString(Coln, DS, StrErrMsg)
                'This function takes the string variable and collection filled XML. Collection is then filled to the string variables
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The business date is the only value read from the Coln argument itself.
                strBusnsDt = objBSyGen.FnRtnEntColValue(Coln, "evBusnsDt")


                ' Example: menu "M1", user "U7" and time "T" give the key "M1U7T".
                strUnqID = strMnuID + strUsrID + strLogDt

                strTName = DS.Tables("SAM_tDSAgentMst").TableName
                ' Throws if TBLCONTROLDEF is missing or has no rows, so the screen XML must carry
                ' a control row with HDU_PK_ID.
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads a record for display. The XML is parsed directly and again through
        ''' FnAsgnXMLToStrVar to fill dsOM and the context fields, a connection is opened under
        ''' strUnqID, and the code then branches on the operation tag. Modes N and M return the
        ''' parsed screen data with status -1, while mode U returns the pending copy from the
        ''' unauthorized queue.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim StrChgsAccCode As String
                Dim strJV_Date As String
                Dim ReturnVal() As String
                ReDim ReturnVal(2)
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                FnAsgnXMLToStrVar(XMLStr, ColnEntVar, dsOM)
                strConn = objBConfg.GetCnStr
                ' Opened only after FnAsgnXMLToStrVar, because that call builds strUnqID.
                objTxn.FuncCreateConnection(strUnqID, strConn)
                ' Record key for the unauthorized queue: branch and file number joined by "|", so
                ' BrID "01" and FileNumber "F9" give "01|F9".
                strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FileNumber")
                Select Case strOPRTN

                    Case "N"

                    Case "M"
                        ' The file number is the lookup key for the grid query below.
                        StrChgsAccCode = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FileNumber")
                        Dim dsTemp As New DataSet
                        Dim dsXMLTT As New DataSet
                        Dim dsAgent As New DataSet
                        If ReturnVal(0) = "-1" Then
                            dsTemp = objTdll.FnXMLToDS(ReturnVal(1), "")
                            If dsTemp.Tables.Count > 0 Then
                                If dsTemp.Tables(0).Rows.Count > 0 Then
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") = dsTemp.Tables(0).Rows(0).Item("BrID")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FileNumber") = dsTemp.Tables(0).Rows(0).Item("FileNumber")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("CusName") = dsTemp.Tables(0).Rows(0).Item("FY2")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("SanctionAmt") = dsTemp.Tables(0).Rows(0).Item("SanctionAmt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("DateofSanction") = dsTemp.Tables(0).Rows(0).Item("DateofSanction")

                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Linsuredfor") = dsTemp.Tables(0).Rows(0).Item("Linsuredfor")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Linsuredwith") = dsTemp.Tables(0).Rows(0).Item("Linsuredwith")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Lpolicynumber") = dsTemp.Tables(0).Rows(0).Item("Lpolicynumber")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Lvaldt") = dsTemp.Tables(0).Rows(0).Item("Lvaldt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Lpremamt") = dsTemp.Tables(0).Rows(0).Item("Lpremamt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Llstpaiddt") = dsTemp.Tables(0).Rows(0).Item("Llstpaiddt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("LplcMatDt") = dsTemp.Tables(0).Rows(0).Item("LplcMatDt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("LPlcMatAmt") = dsTemp.Tables(0).Rows(0).Item("LPlcMatAmt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("LOthDet") = dsTemp.Tables(0).Rows(0).Item("LOthDet")

                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Pinsuredfor") = dsTemp.Tables(0).Rows(0).Item("Pinsuredfor")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Pinsuredwith") = dsTemp.Tables(0).Rows(0).Item("Pinsuredwith")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Ppolicynumber") = dsTemp.Tables(0).Rows(0).Item("Ppolicynumber")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Pvaldt") = dsTemp.Tables(0).Rows(0).Item("Pvaldt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Ppremamt") = dsTemp.Tables(0).Rows(0).Item("Ppremamt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("Plstpaiddt") = dsTemp.Tables(0).Rows(0).Item("Plstpaiddt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("PplcMatDt") = dsTemp.Tables(0).Rows(0).Item("PplcMatDt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("PPlcMatAmt") = dsTemp.Tables(0).Rows(0).Item("PPlcMatAmt")
                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("POthDet") = dsTemp.Tables(0).Rows(0).Item("POthDet")

                                    dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("PropinDname") = dsTemp.Tables(0).Rows(0).Item("PropinDname")


                                End If
                            End If
                        End If

                        'START OF ENABLING VALUES FOR GRID QUERIES

                        ReturnVal = objDAL.FuncSelDSA_GRD(strUnqID, StrChgsAccCode)
                        ' On success the grid rows become a dataset named NewDataSet with a table
                        ' called ITEMDET.
                        If ReturnVal(0) = "-1" Then
                            dsXMLTT = objTdll.FnXMLToDS(ReturnVal(1), "")
                            dsXMLTT.DataSetName = "NewDataSet"
                            dsXMLTT.Tables(0).TableName = "ITEMDET"
                        End If

                    ' Pending-record view: the reply's first table holds, in its first cell, the
                    ' saved screen XML, so it is decoded twice, and that inner dataset is returned
                    ' instead of dsOM.
                    Case "U"
                        Dim dsApprove As New DataSet
                        Dim DsData As New DataSet
                        ReturnVal = objApprval.FnGETUnAuth(strUnqID, strPKID)
                        dsApprove = objTdll.FnXMLToDS(ReturnVal(1), "")
                        DsData = objTdll.FnXMLToDS(dsApprove.Tables(0).Rows(0).Item(0), "")
                        objDALBSy.FnReturnRecStatusEnt(strUnqID, strLang, strMnuID, strScrMVal, ColnEntVar, strOPRTN, strOprBrID, "N", "N")
                        ReturnVal(0) = "-1"
                        ReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, DsData, StrErrMsg)
                        Return ReturnVal
                End Select
                ' Modes N and M reach this point and return the screen dataset as parsed.
                ReturnVal(0) = "-1"
                ReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return ReturnVal
            Catch
                Throw
            Finally
                ' Also runs on the mode U return and on exceptions, so the connection under
                ' strUnqID is closed on each exit.
                objTxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''' <summary>
        ''' Saves or settles a record according to the operation tag: NC creates, MC modifies, A
        ''' approves and R rejects a pending change. Each branch opens its own transaction on the
        ''' connection keyed by strUnqID, records failures in strTxnFlg (or Create in NC), and
        ''' commits only when no failure was recorded. Slot 1 of the result carries the screen XML
        ''' with an outcome message read from the resource table by code. A tag other than these
        ''' four leaves the Select and the function returns Nothing.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim strQry As String 'String to hold the query
                Dim dsTemp As DataSet 'To hold light weigt dataset instances
                Dim strDSXml As String 'String to hold XML 
                Dim strOPRNID As String 'String to hold OPrationID
                Dim strAccNam As String
                Dim strBSCode As String 'String to hold BSCode
                Dim strAccCode As String
                Dim strGL_Code As String ' to hold the Account Code
                Dim ReturnVals(2) As String '(SeqID,StkAdjDetls,ERROR STATUS,ERROR MESSAGE)
                Dim ReturnVal() As String 'String to hold the return value of a Dataacces methos
                Dim ReturnValLoan() As String
                Dim ReturnValsItems() As String 'String to hold the return value for difference grids
                Dim Accnt As String
                ReDim ReturnValsItems(2)
                Dim ReturnVals1(2) As String
                Dim Create As String
                Dim XTDate As String
                Dim strMsg1 As String
                Dim strMsg As String
                Dim lAgencyid As String
                Dim pAgencyid As String
                Dim strPlcbAcno As String
                Dim strNextActivid As String
                Dim strApprType As String
                Dim strNextExpDt As String
                Dim strNextDrID As String
                Dim strNextApprID As String
                Dim strAgentid As String
                Dim strOprnMde, strSchDt As String
                Dim strLEA As String
                Dim strLATS As String
                Dim strLEACCNO As String
                Dim lEADESC As String
                Dim lATSDESC As String
                Dim strNextActID As String
                Dim StrInterBrID As String
                Dim StrIntrBrAcNo As String
                Dim strDfltSchTr As String
                Dim StrErrCode As String
                Dim strFromDt As String
                Dim strFrmDate As String
                Dim strProcCode As String
                Dim dsTemp1 As DataSet
                Dim dsAgBrid As DataSet
                Dim dsAccNo As DataSet
                Dim dsTemp2 As DataSet
                Dim dsTemp3 As DataSet
                Dim dsrec As DataSet
                Dim strBrid As String
                Dim strPayrollAcNo As String
                Dim strAgentType As String
                Dim strBankReferenceNumber As String
                Dim strLoanCustomerId As String
                Dim strCustomerName As String
                Dim strRiskId As String
                Dim strPremiumRate As String
                Dim strEMITenure As String
                Dim strInstalmentAmount As String
                Dim strProposalDate As String
                Dim strSanctionDate As String
                Dim strDisbursalDate As String
                Dim strEMIStartDate As String

                Dim strRemarks As String
                Dim strFileNumber As String
                Dim struserwaivercharges As String
                Dim strRiskreason As String
                Dim strLBrID As String
                Dim strLFileNo As String
                Dim strpldbForAcno As String
                Dim strpldbAccNo As String
                Dim strnextacctivt As String
                Dim strcustomerid As String
                ' These two locals hide the fields of the same name, so the branch ID and record
                ' key set in this method stay inside it.
                Dim strBRSID As String
                Dim strScrMVal As String

                ReDim ReturnValLoan(2)
                ' Cleared on every call because the instance field may still hold "Y" from an
                ' earlier failed save.
                strTxnFlg = ""
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strScrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strOPRTN = objBSyGen.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strLang = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOprBrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Branch of the record itself, not the operator's; it scopes the file number
                ' sequence in NC mode.
                strBRSID = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID")

                ' FnAsgnXMLToStrVar builds strUnqID and the context fields; the XML is then parsed
                ' and re-serialized again so that strXml matches dsOM before it is wrapped for the
                ' data layer.
                FnAsgnXMLToStrVar(strXml, ColnEntVar, dsOM)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                strConn = objBConfg.GetCnStr
                ' Every later transaction call in this method uses this connection through
                ' strUnqID.
                objTxn.FuncCreateConnection(strUnqID, strConn)
                strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + _
                            dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FileNumber")

                Select Case strOPRTN
                    ' New record: insert it, renumber the file if the sequence returns a different
                    ' number, and queue it for approval, all in one transaction.
                    Case "NC"
                        StrDispFld = strUsrID
                        strDSXml = objTdll.FnDSToXML(dsOM)
                        ' The screen values stay escaped; the procedure reads nested XML in a
                        ' value from its text.
                        strQry = strXml
                        ' MAINTAG gives the fragments a single root element before they
                        ' are passed to the data layer. The same wrapping is repeated for MC, A
                        ' and R, and the data layer receives the same shape each time.
                        strQry = "<MAINTAG>" + strQry + "</MAINTAG>"
                        ReturnVals(0) = "-1"
                        If ReturnVals(0) = "-1" Then
                            ReturnValLoan(0) = "-1"
                            If ReturnValLoan(0) = "-1" Then
                                ' The insert, the renumbering and the queue inserts share this
                                ' transaction, so a rollback after a failed queue insert also
                                ' undoes the insert.
                                objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                                'Insert PLA details in new mode
                                ReturnVals = objDAL.FnSAM_sInsDSAgentDetls(strUnqID, strQry)
                                ' Tables(0) below is treated as the SAM_tDSAgentMst table, so that
                                ' table must come first in the parsed XML. If the sequence returns
                                ' a different file number, the record, the queue key and the
                                ' queued XML are rebuilt with it.
                                If (ReturnVals(0) = "-1") Then
                                    strFileNumber = FnSetNextAgentID(strUnqID, dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("FileNumber"), "FileNumber", strBRSID)

                                    If (dsOM.Tables(0).Rows(0).Item("FileNumber") <> strFileNumber) Then
                                        dsOM.Tables(0).Rows(0).Item("FileNumber") = strFileNumber
                                        strScrMVal = dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") + "|" + strFileNumber
                                        strDSXml = objTdll.FnDSToXML(dsOM)
                                        ' The P010 message is that resource filled with the
                                        ' FileNumber caption, followed by " : " and the assigned
                                        ' number.
                                        strcustomerid = clsXMLMessage.FnReadCaption(ScrXmlCaption, " ", "FileNumber")
                                        strcustomerid = clsXMLMessage.FnAssgnMsgParam(strcustomerid & "|" & strcustomerid, objTdll.FNReadResource("P010", strLang, "MSG"))
                                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P010", "PROCESS", strcustomerid & " : " & strFileNumber, "")

                                    End If
                                Else
                                    ' Insert failure: roll back and return at once with message
                                    ' 91; slot 0 keeps the data layer's failure code.
                                    objTxn.FuncRollbackTransaction(strUnqID)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "91", "", objTdll.FNReadResource("91", strLang, "MSG"), "")
                                    ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                    Return ReturnVals
                                End If

                                ' With a parent menu, the parent's record is queued first only
                                ' when FnFetchFrmUnAuth reports none pending ("0") for this key,
                                ' and this screen's record follows only if that insert returned
                                ' -1. If the parent already has a pending entry, only this record
                                ' is queued. Any failing insert sets Create to "0".
                                If Not (_ParentMnuId = "") Then
                                    ReturnVals = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                    If ReturnVals(0) = "0" Then
                                        ReturnVals = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                        If (ReturnVals(0) = "-1") Then
                                            ReturnVals = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strDSXml)
                                            If Not (ReturnVals(0) = "-1") Then
                                                Create = "0"
                                            End If
                                        Else
                                            Create = "0"
                                        End If
                                    Else
                                        ReturnVals = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strDSXml)
                                        If Not (ReturnVals(0) = "-1") Then
                                            Create = "0"
                                        End If
                                    End If

                                Else

                                    ' No parent menu: only this screen's record is queued.
                                    ReturnVals = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strDSXml)
                                    If Not (ReturnVals(0) = "-1") Then
                                        Create = "0"
                                    End If


                                End If

                                ' Create is set only by a failed queue insert, so a clean path
                                ' commits and reports P006.
                                If strTxnFlg = "Y" Or Create = "0" Then
                                    objTxn.FuncRollbackTransaction(strUnqID)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                                Else
                                    objTxn.FuncCommitTransaction(strUnqID)
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objTdll.FNReadResource("P006", strLang, "MSG"), "")
                                End If
                                ' Slot 0 holds the status of the last queue call, which is
                                ' returned as the overall status.
                                ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                dsTemp2 = objTdll.FnXMLToDS(ReturnValLoan(1), "")
                                strBrid = dsTemp2.Tables(0).Rows(0).Item("Msg")
                                strMsg = "Data. Agent Already Exists in the Branch " & " " + strBrid + " " & " Kindly Add As SubBranch in the Respective Branch"
                                strMsg1 = clsXMLMessage.FnAssgnMsgParam(strMsg, objTdll.FNReadResource("V002", strLang, "MSG"))
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V002", "PROCESS", strMsg1, "")

                                ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"), "")
                            ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        Return ReturnVals

                    ' Modify: check the request with FnSAM_sChkBrid, then call FnChkApprv, which
                    ' aborts with E001 when it returns "0", then insert or update the pending
                    ' record for this key. The main table is not written here; approval applies
                    ' the change later.
                    Case "MC"
                        StrDispFld = strUsrID
                        strQry = strXml
                        strQry = "<MAINTAG>" + strQry + "</MAINTAG>"
                        ReturnVals = objDAL.FnSAM_sChkBrid(strUnqID, strQry)
                        If ReturnVals(0) = "-1" Then
                            ' The transaction starts only after the branch check passes; a failed
                            ' check returns V012 without opening one.
                            objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                            ReturnVals = objApprval.FnChkApprv(strUnqID, strMnuID)
                            If ReturnVals(0) = "0" Then
                                strTxnFlg = "Y"
                                objTxn.FuncRollbackTransaction(strUnqID)
                                StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                                ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            Else
                                strDSXml = objTdll.FnDSToXML(dsOM)
                                ' ReturnVals1 tells whether an entry is already pending: "0" means
                                ' none, so one is inserted with the same parent-first rule as NC;
                                ' otherwise FnUpdateUnAuth replaces the existing entry.
                                ReturnVals1 = objApprval.FnFetchFrmUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                                If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                                If ReturnVals1(0) = "0" Then
                                    If Not (_ParentMnuId = "") Then
                                        ReturnVals = objApprval.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID)
                                        If ReturnVals(0) = "0" Then
                                            ReturnVals = objApprval.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, _ParentXML)
                                            If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                                            If ReturnVals(0) = "-1" Then
                                                ReturnVals = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strDSXml)
                                                If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                                            End If
                                        Else
                                            ReturnVals = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strDSXml)
                                            If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                                        End If
                                    Else
                                        ReturnVals = objApprval.FnInsertUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strUsrID, strLogDt, strDSXml)
                                        If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                                    End If
                                Else
                                    ReturnVals = objApprval.FnUpdateUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID, StrDispFld, strDSXml, strUsrID, strLogDt)
                                    If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                                End If
                                ' Success sends P001 with status -1; a failure sends E001 and
                                ' keeps the failing call's status in slot 0.
                                If strTxnFlg <> "Y" Then
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P001", "Process", objTdll.FNReadResource("P001", strLang, "MSG"), "")
                                    ReturnVals(1) = StrErrMsg
                                    ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                    ReturnVals(0) = "-1"
                                Else
                                    StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                                    ReturnVals(1) = StrErrMsg
                                    ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                                End If
                                ' Commit or rollback follows the same flag, after the message has
                                ' been built.
                                If strTxnFlg = "Y" Then
                                    objTxn.FuncRollbackTransaction(strUnqID)
                                Else
                                    objTxn.FuncCommitTransaction(strUnqID)
                                End If
                            End If
                        Else
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "V012", "PROCESS", objTdll.FNReadResource("V012", strLang, "MSG"), "")
                            ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        Return ReturnVals

                    ' Approve: FnApprove returns a code in slot 0. A code of 1 means the pending
                    ' record is released, so it is written to the main table and removed from the
                    ' queue. A code of 2 sends P014 but is reported as -1, and codes 3, 4 and 5
                    ' map to P007, V040 and P008. Every code other than 1 and 2 sets strTxnFlg, so
                    ' the transaction is rolled back.
                    Case "A"
                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                        ReturnVals = objApprval.FnApprove(strUnqID, strMnuID, strScrMVal, strOprBrID, strUsrID, strLogDt)
                        If Not (ReturnVals(0) = "1") And Not (ReturnVals(0) = "2") Then strTxnFlg = "Y"
                        If ReturnVals(0) = "1" Then
                            dsTemp3 = New DataSet
                            dsrec = New DataSet
                            ' The approval reply nests the saved screen XML in its first cell, so
                            ' it is decoded twice. dsOM is replaced by a copy of that record, so
                            ' the update and the returned XML use the approved data, not the
                            ' request's.
                            dsTemp3 = objTdll.FnXMLToDS(ReturnVals(1), "")
                            dsrec = objTdll.FnXMLToDS(dsTemp3.Tables(0).Rows(0).Item(0), "")
                            dsOM = dsrec.Copy()
                            strQry = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                            strQry = "<MAINTAG>" + strQry + "</MAINTAG>"
                            ' The operation tag is passed along, so approve and reject both call
                            ' this same update routine.
                            ReturnVals = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strQry, strOPRTN)
                            If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                            ReturnVals = objApprval.FnDeleteUnAuth(strUnqID, strMnuID, strScrMVal, strOprBrID)
                            If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                            ' In a single-line If the Else covers both statements after it, so any
                            ' failure sets slot 0 to "0" and the code to E001. Example: update -1,
                            ' delete -1 and an empty flag give P003.
                            If ReturnVals(0) = "-1" And strTxnFlg <> "Y" Then StrErrCode = "P003" Else ReturnVals(0) = "0" : StrErrCode = "E001"
                        ElseIf ReturnVals(0) = "2" Then
                            StrErrCode = "P014"
                            ReturnVals(0) = "-1"
                        ElseIf ReturnVals(0) = "3" Then
                            StrErrCode = "P007"
                        ElseIf ReturnVals(0) = "4" Then
                            StrErrCode = "V040"
                        ElseIf ReturnVals(0) = "5" Then
                            StrErrCode = "P008"
                        End If
                        ' E001 is sent with the category ERROR, and every other code with Process.
                        StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, StrErrCode, IIf(StrErrCode = "E001", "ERROR", "Process"), objTdll.FNReadResource(StrErrCode, strLang, "MSG"), "")
                        If strTxnFlg = "Y" Then
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Return ReturnVals

                    ' Reject: FnReject on the queue entry, then the main-table update with the
                    ' request's own XML. P004 and a commit need the update to return -1 and no
                    ' earlier failure; otherwise slot 0 becomes "0", E001 is sent and the
                    ' transaction is rolled back.
                    Case "R"
                        strQry = strXml
                        strQry = "<MAINTAG>" + strQry + "</MAINTAG>"
                        objTxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                        ReturnVals = objApprval.FnReject(strUnqID, strMnuID, strScrMVal, strOprBrID)
                        If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                        ReturnVals = objDAL.FnSAM_sUPDDSAgentDetls(strUnqID, strQry, strOPRTN)
                        If ReturnVals(0) = "0" Then strTxnFlg = "Y"
                        If ReturnVals(0) = "-1" And strTxnFlg <> "Y" Then
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "P004", "Process", objTdll.FNReadResource("P004", strLang, "MSG"), "")
                            ReturnVals(1) = StrErrMsg
                            ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        Else
                            ReturnVals(0) = "0"
                            StrErrMsg = objXMLMsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objTdll.FNReadResource("E001", strLang, "MSG"), "")
                            ReturnVals(1) = StrErrMsg
                            ReturnVals(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                        End If
                        If strTxnFlg = "Y" Then
                            objTxn.FuncRollbackTransaction(strUnqID)
                        Else
                            objTxn.FuncCommitTransaction(strUnqID)
                        End If
                        Return ReturnVals

                End Select

            Catch ex As Exception
                ' An exception rolls back whatever transaction is open under strUnqID before it is
                ' rethrown.
                objTxn.FuncRollbackTransaction(strUnqID)
                objTxn.FuncCloseConnection(strUnqID)
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)

            End Try
        End Function

        'DeleteFromDB: this function Deletes a record from table based on keys
        Public Function FnDeleteFrmDB(ByVal Xmlstr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Parses the request and returns it re-serialized with status -1; no data-layer call
            ' is made. The Finally closes whatever connection the current strUnqID names, and here
            ' that value comes from an earlier call on this instance.
            Try

                Dim da As String
                Dim ReturnVal() As String
                ReDim ReturnVal(2)
                objXMLMsg.FuncGetXMLString(Xmlstr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                ReturnVal(0) = "-1"
                ReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)
                Return ReturnVal

            Catch ex As Exception
                objTxn.FuncRollbackTransaction(strUnqID)
                Throw
            Finally
                objTxn.FuncCloseConnection(strUnqID)

            End Try


        End Function

        'CallFrmUIEvents : this function contains event referring to various control
        Public Function FnCallFrmUIEvent(ByVal XMLStr As String, ByVal Ctrl As String, ByVal EventName As String, Optional ByVal AllowOverride As Boolean = False) As String()

            ' Ctrl and EventName are not read; the request is parsed and returned with status -1.
            Try
                Dim Outstr As DataSet
                Dim dsTemp1 As New DataSet

                Dim Purpose As String

                Dim ReturnVal(2) As String

                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)


                ReturnVal(0) = "-1"


                ReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return ReturnVal

            Catch

                Throw
            End Try

        End Function


        ''' <summary>
        ''' Prepares a blank screen: a fresh dataset is parsed, and the operator's branch from the
        ''' evBrID context entry is stamped into the record's BrID. The XML must include a
        ''' SAM_tDSAgentMst row, or the assignment throws.
        ''' </summary>
        Public Function FnInitPage(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Try
                'String to hold XML 

                Dim ReturnVal(2) As String
                dsOM = New DataSet


                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)

                dsOM.Tables("SAM_tDSAgentMst").Rows(0).Item("BrID") = objBSyGen.FnRtnEntColValue(ColnEntVar, "evBrID")
                ReturnVal(0) = "-1"
                ReturnVal(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsOM, StrErrMsg)

                Return ReturnVal


            Catch

                Throw

            End Try

        End Function


        ''' <summary>
        ''' Returns lookup-list XML for purpose. Only user, menu and time are read from the context
        ''' to build strUnqID, the list is fetched with empty parameter collections, and dsOM is
        ''' replaced by the result before it is serialized. Unlike the other public methods it
        ''' returns a plain string, not a status array.
        ''' </summary>
        Public Function FnRtnListItem(ByVal purpose As String, ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String
            Try
                dsOM = New DataSet
                Dim colBnkDet As New Collection
                Dim colParams As New Collection
                objXMLMsg.FuncGetXMLString(XMLStr, ColnEntVar, dsOM, StrErrMsg, XMLSchema)
                strUsrID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strMnuID = objBSyGen.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strLogDt = objBSyGen.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strUnqID = strMnuID + strUsrID + strLogDt
                objDALBSy.FuncInitComp()
                Dim StrSql As String
                dsOM = objDALBSy.FnRtnListItem(strUnqID, purpose, colParams, colBnkDet)



                Dim XmlStr1 As String
                XmlStr1 = objTdll.FnDSToXML(dsOM)
                Return XmlStr1


            Catch

                Throw
            End Try

        End Function

        ''' <summary>
        ''' Fetches the next sequence value for strPurpose in branch StrBrid and returns the first
        ''' row's Value; when there are no rows the function ends without a value and returns
        ''' Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal StrBrid As String)
            Try
                Dim DsSeq As New DataSet
                Dim dsTemp As New DataSet
                DsSeq = objTdll.FnXMLToDS(objSeqGen.GetNextValue(strUnqID, strPurpose, StrBrid), "")
                If DsSeq.Tables(0).Rows.Count > 0 Then
                    Dim strTempValue As String
                    strTempValue = DsSeq.Tables(0).Rows(0).Item("Value")
                    FnGetAutoNum = strTempValue
                    Exit Function
                End If
            Catch
                Throw
            Finally

            End Try
        End Function


        ''' <summary>
        ''' Writes one UI instruction row into TBLOMTASK: the control ID, the enable, visible,
        ''' read-only, row-hide and clear flags, and a focus target. Chr(0) is the "not given"
        ''' marker for each flag and is written as an empty string.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, _
                                    ByVal CtlID As String, _
                                    Optional ByVal yRnEnable As Char = Chr(0), _
                                    Optional ByVal yRnVisible As Char = Chr(0), _
                                    Optional ByVal yRnReadOnly As Char = Chr(0), _
                                    Optional ByVal yRnRowHide As Char = Chr(0), _
                                    Optional ByVal yRnClearCtl As Char = Chr(0), _
                                    Optional ByVal FocusToCtlID As String = Nothing, _
                                    Optional ByVal IsNewDataRow As Boolean = False)

            Try
                ' Defaults to the last existing row, so without IsNewDataRow the call overwrites
                ' the previous instruction. With an empty table and IsNewDataRow False the index
                ' is -1 and the row access throws, so the first call must ask for a new row.
                Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim drNew As DataRow
                ' Example: with 2 rows intRow starts at 1; IsNewDataRow raises it to 2, the check
                ' 2 <= 2 holds, and a new row is appended at index 2 for the assignments below.
                If IsNewDataRow = True Then
                    intRow = intRow + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                        drNew = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(drNew)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(intRow)("CTLID") = CtlID

                If yRnEnable <> Chr(0) Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("ENABLE") = ""
                End If

                If yRnVisible <> Chr(0) Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("VISIBLE") = ""
                End If

                If yRnReadOnly <> Chr(0) Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("READONLY") = ""
                End If

                If yRnRowHide <> Chr(0) Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("ROWHIDE") = ""
                End If

                If yRnClearCtl <> Chr(0) Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("CLEARCTL") = ""
                End If

                ' Comparing a String with Nothing treats Nothing as empty, so both Nothing and ""
                ' write an empty FOCUSTOCTRL.
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow)("FOCUSTOCTRL") = ""
                End If


            Catch
                Throw
            Finally

            End Try

        End Function

        ''Assign Itm Name & Val in each Row
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            ' Adds ItmName as a string column to the first table and puts ItmVal in every row; an
            ' empty ItmVal leaves the new cells DBNull. Adding a name that already exists throws,
            ' so each name can be added only once per dataset.
            Try

                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))

                For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                    If ItmVal <> "" Then
                        DSet.Tables(0).Rows(i).Item(ItmName) = ItmVal.ToString
                    End If
                Next

            Catch : Throw
            End Try
        End Function

    End Class
End Namespace
