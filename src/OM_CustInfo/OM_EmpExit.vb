' Serves an employee-exit screen on the server. Each request arrives as screen XML, is parsed into
' datasets, and most methods answer with a string array whose slot 0 is a status code ("-1" on
' success) and whose slot 1 is reply XML carrying any appended messages. Every public method that
' takes that XML first calls FnAssgnEvToStr, which loads the event values into class fields and
' builds strUnqID, the key under which objtxn opens the connection and any transaction. Control
' states go back as TBLOMTASK rows built by Fntask, FntaskMember and FnTaskGroup.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports DAL_Address
Namespace OM_CustInfo
    ''' <summary>
    ''' One instance keeps its helper objects, datasets and request values in fields rather than
    ''' locals, and each entry point refills the fields it needs from the XML it receives. The
    ''' connection helper objtxn is addressed only through strUnqID, so every database call inside a
    ''' method passes the key that FnAssgnEvToStr built for that request.
    ''' </summary>
    Public Class OM_EmpExit

        ''' <summary>
        ''' Source of the connection string. FnAssgnEvToStr reads GetCnStr on every request, so each
        ''' call opens its connection with the current setting.
        ''' </summary>
        Private objBbkConfig As New CBS_Config
        Private objBL As New clsBL_CustomerMaster
        Private objdraft As New DAL_Draft
        ''' <summary>
        ''' Data access for exit records and for the customer-master, address, product and charge
        ''' lookups used by the approval and control-event paths. Its methods take strUnqID so they
        ''' run on the connection and transaction opened here.
        ''' </summary>
        Private objdal As New clsDAL_EmpExit
        Private ObjWELNONO As New clsWELNONO
        ''' <summary>
        ''' Conversion helper used throughout: it turns datasets into XML and back, switches grid
        ''' XML between attribute and element layouts, and reads message text for a key and language
        ''' from resources.
        ''' </summary>
        Private objTDll As New StrManip
        Private objWELNONOGEN As New clsWELNONOGEN
        ''' <summary>
        ''' Builds and reads the message XML. FuncGetXMLString parses a request into a dataset and
        ''' ColnEntVar, FuncSetXMLString builds a reply from a dataset and the accumulated message
        ''' text, and FuncAppendMessage adds one coded message to that text.
        ''' </summary>
        Private objXMLMsg As New clsXMLMessage
        ''' <summary>
        ''' Connection and transaction helper keyed by strUnqID. Each method here that opens a
        ''' connection also closes it: every one of them in a Finally block except FnInitPage, which
        ''' closes it right after opening.
        ''' </summary>
        Private objtxn As New DAComCon
        ''' <summary>
        ''' Sequence helper behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum; its replies are XML
        ''' whose first row carries the value in a Value column.
        ''' </summary>
        Private objseq As New DAComCon_SeqCreator
        ''' <summary>
        ''' Used for the pending-record steps: approve, reject, approval check and deletion by menu
        ''' and screen key. The approval, reject and delete paths read their status from slot 0 of
        ''' its replies.
        ''' </summary>
        Private objuna As New TTUnAuthorized
        Private objadd As New DAL_Address

        ''' <summary>
        ''' Event values parsed from the request, read by name through FnRtnEntColValue and changed
        ''' through FnChngEntColValues. FuncGetXMLString refills it on each parse.
        ''' </summary>
        Private ColnEntVar() As Collection
        ''' <summary>
        ''' Working dataset for most methods: a second parse of the same request that supplies keys,
        ''' receives edits and is serialized into the reply. The ds field holds the parse made
        ''' inside FnAssgnEvToStr.
        ''' </summary>
        Private dsRtn As New DataSet
        Private dsBy As New DataSet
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
        ''' Reply array used by FnSetToDB and FnFetchFrmDB. The (2) bound gives three slots, and
        ''' only slots 0 and 1 are filled. FnInitPage declares a local of the same name and leaves
        ''' this field untouched.
        ''' </summary>
        Private StrRet(2) As String
        Private StrUnRet(2) As String
        Private StrAddRet(2) As String
        Private StrRetLcl(2) As String
        Private strChargeID(2) As String
        Private Ret(2), RetDesc(2) As String
        Private strLclRet(2) As String
        Private strAppRet(2) As String
        Private StrSelChkLstItems() As String
        Private _ParentMnuId, _ScrXmlSchema, _ParentXML, strScrChangXML, _ScrXmlCaption, _ParentScrId As String
        ''' <summary>
        ''' strOPRTN is the operation tag that picks the branch in FnSetToDB and FnFetchFrmDB.
        ''' StrCommitFld is "-1" while every step has succeeded, and the first failure sets it to
        ''' "0"; only the start of FnSetToDB and FnDeleteFrmDB sets it back to "-1". strtxnflag is
        ''' "Y" only while FnSetToDB has a transaction open, so its Finally block can roll back a
        ''' transaction left open by an exception.
        ''' </summary>
        Private strCrtdBy, StrMnuId, strerrmsg1, SelectedItems, StrChrgId, strapprove, strPKID, StrBrId, strchecksum, StrCommitFld, stradd, strCrtdDtTime, strerrmsg, strlang, strTblName, strOPRTN, strUnqID, strScrMnVal, strMsgID, StrFldNm, StrtblNm, mode, strconn, strPrdId, StrDispFld As String
        Private strCusId, StrMsgParam, strscreenxml, StrOprBrId, strtxnflag As String
        Private inti, IntVald As Integer
        Private tranmode1, tranmode2 As Boolean
        Private strScrID As String


        ''' <summary>
        ''' Prepares the reply for the screen's first load. The request is parsed twice: once inside
        ''' FnAssgnEvToStr into a dataset named DETAIL and once into dsRtn. The operator branch from
        ''' evBrId is written into TBLCONTROL, and the method returns "-1" with the reply XML. The
        ''' connection is opened and closed with no query in between, so only the connection string
        ''' and key set by FnAssgnEvToStr are exercised.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim AllowOverr As New DataSet
                Dim StrRet(2) As String
                AllowOverr.DataSetName = "DETAIL"
                FnAssgnEvToStr(strXml, ColnEntVar, AllowOverr)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' TBLCONTROL needs at least one row here. Whatever BranchId the screen sent is
                ' replaced by the evBrId event value.
                dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn) 'Open the connection
                objtxn.FuncCloseConnection(strUnqID)
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch
                Throw
            End Try
        End Function
        Public Property ParentScrId() As String
            Get
                Return (_ParentScrId)
            End Get
            Set(ByVal Value As String)
                _ParentScrId = Value
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                Return (_ParentMnuId)
            End Get
            Set(ByVal Value As String)
                _ParentMnuId = Value
            End Set
        End Property
        Public Property ParentXML() As String
            Get
                Return (_ParentXML)
            End Get
            Set(ByVal Value As String)
                _ParentXML = Value
            End Set
        End Property
        ''' <summary>
        ''' Must run before anything reads the request fields. It parses strXML into DS and
        ''' ColnEntVar, takes the connection string, and copies menu, user, timestamp, language,
        ''' operation tag, branch and screen id into the class fields that the rest of the calling
        ''' method uses.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema) 'Get the XML message to dataset and check the operation
                strconn = objBbkConfig.GetCnStr 'Get the connection String

                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")                   'Get the value for UserId 
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")    'Get the Sysem date
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")      'Get the language selected by the user
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")      'Get the tag where the operation is performed
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' The transaction key is the user id, menu id and evDateTime joined, with spaces
                ' removed. For example, user "U1", menu "M5" and time "12 30" give "U1M51230".
                ' objtxn tracks this request's connection and transaction under that key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes the request according to the operation tag in strOPRTN: NC and GC insert an exit
        ''' record, MC updates it, NF and GF save a new or existing draft, A approves a pending
        ''' record and R rejects one. Each branch opens a ReadCommitted transaction on strUnqID,
        ''' commits only when its status is "-1" and otherwise rolls back. The Finally block rolls
        ''' back any transaction left open and closes the connection. Slot 0 is "-1" on success and
        ''' "0" on failure, though reject can pass its own code through; slot 1 is the reply XML.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Dim uncheck_dsnew, dsgen, dsmem, dsslack As DataSet
                Dim intc, x As Integer
                Dim straddsecisdc As String
                Dim strConst, strConstTypCode, strAcNo, stAdrAuthChk, stAdrUpdate, strEmpNo, strCondn As String
                Dim i, j As Integer
                Dim strnewcusid As String
                Dim numval As Object
                Dim StrMemTypeCode As String
                Dim strAutoNum As String

                dsgen = New DataSet
                dsmem = New DataSet
                uncheck_dsnew = New DataSet
                dsslack = New DataSet
                ' strAutoNum stays "0" in this method and becomes the fourth part of the new
                ' customer id built in the approval branch. StrCommitFld starts at "-1" on each
                ' call because the field keeps the previous call's result.
                strAutoNum = "0"
                StrCommitFld = "-1"

                ' ds keeps the parse made by FnAssgnEvToStr; the GF draft update saves it and
                ' FnChkChildApproval reads it. dsRtn is a second parse of the same request, used
                ' for keys, record writes and the reply.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' Row 0 of TBLCONTROL, SAM_tEmpExit and TBLCONTROLDEF must exist. A missing row
                ' throws here, before any connection is opened.
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
                strEmpNo = dsRtn.Tables("SAM_tEmpExit").Rows(0)("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Screen key for drafts and pending records: the branch, a pipe, then the employee
                ' number. Branch "01" and EmpNo "E7" give "01|E7".
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("SAM_tEmpExit").Rows(0)("EmpNo")
                ' Name of the first table, used later to find the CusID caption for the approval
                ' message.
                strTblName = dsRtn.Tables(0).TableName
                Dim StrEmpExitID As String
                StrEmpExitID = dsRtn.Tables("SAM_tEmpExit").Rows(0)("EmpExitID")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Insert branch: the whole of dsRtn is serialized and sent to FnInsExit with the
                ' employee number and exit id. A slot 0 of "-1" commits and adds a success
                ' message; any other value rolls back with a failure message. strtxnflag is set
                ' back to "N" before returning, so the Finally block does not roll back a second
                ' time.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    Dim strCustDet As String
                    strCustDet = objTDll.FnDSToXML(dsRtn)
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strLclRet = objdal.FnInsExit(strUnqID, strEmpNo, StrEmpExitID, strCustDet)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    strtxnflag = "N"


                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ElseIf strOPRTN = "MC" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Dim strEmpUpdate As String
                    strEmpUpdate = objTDll.FnDSToXML(dsRtn)
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strLclRet = objdal.FnUpdateExit(strUnqID, strEmpNo, StrEmpExitID, strEmpUpdate)

                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    strtxnflag = "N"


                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet

                ElseIf strOPRTN = "NF" Then
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(dsRtn)

                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)

                    If Not strLclRet(0) = "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' The status first chooses the message and slot 0, then the same status
                    ' chooses commit or rollback. Both paths set strtxnflag back to "N".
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
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(ds)
                    strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If Not strLclRet(0) = "-1" Then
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
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strAppRet(0) = "1" Then
                        Dim str_child As DataSet
                        str_child = New DataSet
                        ' Slot 1 of the approval reply is XML whose first table's first cell holds
                        ' the saved screen XML. That inner XML becomes str_child, and dsnew is a
                        ' copy of it, so the edits below change only dsnew.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                        str_child = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        dsnew = str_child.Copy
                        ' Columns from index 1 onward of the approval row are copied onto every
                        ' CUS_tCusMst row of dsnew; column 0 is skipped because it is the nested
                        ' screen XML. A row with four columns copies columns 1, 2 and 3.
                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "CUS_tCusMst")
                        Next i
                        ' Detail grid round trip: the attribute XML is parsed, rewritten in
                        ' element layout and parsed again so the grid becomes the ITEMDET table.
                        ' The same approval columns are stamped on each grid row, and the grid is
                        ' stored back in attribute layout. An empty value, or a parse with no
                        ' table or no rows, leaves the column as it was.
                        numval = dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                        If numval <> "" Then
                            dsgen = objTDll.FnXMLToDS(numval, "")
                            If dsgen.Tables.Count > 0 Then
                                If dsgen.Tables(0).Rows.Count > 0 Then
                                    numval = objTDll.FnXMLInEltFrmt(dsgen)
                                    dsgen = objTDll.FnXMLToDS(numval, "")
                                    dsgen.Tables(0).TableName = "ITEMDET"
                                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDSApp(dsgen, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "ITEMDET")
                                    Next i
                                    dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsgen)
                                End If
                            End If
                        End If
                        ' The same round trip for the Description grid of CUS_tMemTypes, run
                        ' whenever the stored value is not empty.
                        numval = dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                        If numval <> "" Then
                            dsmem = objTDll.FnXMLToDS(numval, "")
                            numval = objTDll.FnXMLInEltFrmt(dsmem)
                            dsmem = objTDll.FnXMLToDS(numval, "")
                            dsmem.Tables(0).TableName = "ITEMDET"
                            For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(dsmem, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "ITEMDET")
                            Next i
                            dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsmem)
                        End If

                        ' Flags for the master write: the approval path passes "N" and "Y", while
                        ' the reject branch passes "R" and "N" to the same FuncCUS_sUPDCusMst.
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        stAdrAuthChk = "N"
                        stAdrUpdate = "Y"

                        ' strAcNo is the customer id currently on the record. It is compared with
                        ' the derived id and becomes the key of the saved addresses.
                        strAcNo = dsRtn.Tables(0).Rows(0)("CusId")

                        ' strConst, the last part of the new customer id, comes from the AutoNum
                        ' column of TBLCONTROL.
                        strConst = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")

                        ' Constitution code lookup; its first row must exist. ConstType
                        ' "Individual" maps to "I", "Institution" to "N" and any other value to
                        ' "T". FnCallFrmUIEvent maps the same field differently: there, anything
                        ' other than "Individual" becomes "O".
                        dsslack = objTDll.FnXMLToDS((objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode"))), "")
                        strConstTypCode = dsslack.Tables(0).Rows(0)("ConstType")
                        If strConstTypCode = "Individual" Then
                            strConstTypCode = "I"
                        ElseIf strConstTypCode = "Institution" Then
                            strConstTypCode = "N"
                        Else
                            strConstTypCode = "T"
                        End If

                        ' Pads one- and two-character branch ids to three characters, so "5"
                        ' becomes "005" and "12" becomes "012". An empty id becomes "00", and
                        ' longer ids stay as they are.
                        If Len(StrBrId) <= 1 Then
                            StrBrId = "00" & StrBrId
                        ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                            StrBrId = "0" & StrBrId
                        End If

                        ' Share type from TBLCONTROL: "ASREP" or "ASINST" in any letter case map
                        ' to "A", "BS" only in exactly that case maps to "B", and anything else
                        ' maps to "N".
                        StrMemTypeCode = dsnew.Tables("TBLCONTROL").Rows(0)("ShrType")
                        If UCase(StrMemTypeCode) = "ASREP" Or UCase(StrMemTypeCode) = "ASINST" Then
                            StrMemTypeCode = "A"
                        ElseIf StrMemTypeCode = "BS" Then
                            StrMemTypeCode = "B"
                        Else
                            StrMemTypeCode = "N"
                        End If

                        ' The new customer id is member type, padded branch, constitution type,
                        ' strAutoNum and AutoNum joined together. "A", "005", "I", "0" and "123"
                        ' give "A005I0123".
                        Dim tmpstr(4) As String
                        tmpstr(0) = StrMemTypeCode
                        tmpstr(1) = StrBrId
                        tmpstr(2) = strConstTypCode
                        tmpstr(3) = strAutoNum
                        tmpstr(4) = strConst
                        strnewcusid = String.Concat(tmpstr)

                        ' The trimmed ids are compared. Only when they differ is NewCusID set in
                        ' TBLCONTROL and a P010 message appended; its parameters are the CusID
                        ' caption twice, pipe-separated, followed by the new id.
                        If Not strAcNo.Trim = strnewcusid.Trim Then
                            dsnew.Tables("TBLCONTROL").Rows(0)("NewCusID") = strnewcusid.Trim
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")

                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strnewcusid, "")
                        End If


                        ' When the charges row has a ChargeID, FnAssignToDSApp stamps the approval
                        ' date and the approving user on every CUS_tAcctCharges row, adding those
                        ' columns if they are missing.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        If Not SelectedItems = "" Then
                            FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")

                        End If

                        ' The master write receives dsnew serialized by FuncSetXMLString.
                        ' FnChkChildApproval then runs whatever the write returned and can turn
                        ' strLclRet into status "0" with child errors appended to its message. On
                        ' failure the transaction is rolled back and strLclRet is returned at
                        ' once, with slot 1 replaced by reply XML built from dsRtn and the error
                        ' text.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, stAdrAuthChk, stAdrUpdate, strOPRTN, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If

                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        End If

                        ' The pending entry for this screen key is removed only after the master
                        ' write and the child check succeed.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If Not strLclRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        If strLclRet(0) = "-1" Then
                            uncheck_dsnew = dsnew.Copy
                            ' Column 0 of TBLCONTROL in the copy holds the address XML. An empty
                            ' value skips saving addresses entirely.
                            straddsecisdc = uncheck_dsnew.Tables("TBLCONTROL").Rows(0)(0)

                            If Not straddsecisdc = "" Then

                                dsAddRef = objTDll.FnXMLToDS(straddsecisdc, "")

                                straddsecisdc = objTDll.FnXMLInEltFrmt(dsAddRef)

                                dsAddRef = objTDll.FnXMLToDS(straddsecisdc, "")
                                dsAdd = New DataSet
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                ' dsAdd has a single ITEMDET row that is overwritten for each
                                ' address row, so each pass serializes one address. Columns are
                                ' created on the first pass only, and the dssupd approval columns
                                ' are added after them on that pass. Later passes keep those
                                ' approval values, because the copy loop covers only the address
                                ' columns.
                                For intc = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For x = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intc = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(x).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0)(x) = dsAddRef.Tables(0).Rows(intc)(x)
                                    Next
                                    If intc = 0 Then
                                        For j = 1 To dssupd.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(j).ToString, dssupd.Tables(0).Rows(0)(j), "ITEMDET")

                                        Next
                                    End If
                                    straddsecisdc = objTDll.FnXMLInAttrFrmt(dsAdd)

                                    ' Each address gets purpose "CUS", the current customer id as
                                    ' key and sub id "1". With strOPRTN "A", FnAssignAddsToDS
                                    ' stamps the approval columns from FnChkApprv and adds the
                                    ' creation fields.
                                    strCondn = FnAssignAddsToDS("CUS", strAcNo, "1", straddsecisdc, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd = stradd + strCondn

                                Next
                                ' Removing every NewDataSet wrapper and adding one around the
                                ' whole joins the pieces into one document:
                                ' "<NewDataSet><a/></NewDataSet><NewDataSet><b/></NewDataSet>"
                                ' becomes "<NewDataSet><a/><b/></NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                ' All addresses are saved in one call on the same transaction. A
                                ' status other than "-1" marks the whole approval as failed.
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")  'ADD
                                If Not StrAddRet(0) = "-1" Then StrCommitFld = "0"


                            End If
                        End If


                        ' Message key P003 when every step succeeded, E001 otherwise; the key is
                        ' appended after the code branches.
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If


                    ElseIf strAppRet(0) = "2" Then
                        ' Codes "2", "3" and "5" only choose the message. "3" and "5" also force
                        ' rollback, while "2" leaves StrCommitFld at "-1", so the transaction
                        ' commits.
                        strMsgID = "P014"
                    ElseIf strAppRet(0) = "3" Then
                        strMsgID = "P007"
                        StrCommitFld = "0"
                    ElseIf strAppRet(0) = "4" Then

                        ' Code "4": the child-approval check runs on dsRtn, then
                        ' FnChkChildApproval may add member-account errors. On failure the
                        ' transaction is rolled back here and strtxnflag cleared, so the final
                        ' step below skips a second rollback. On success the pending entry is
                        ' deleted and message V040 is chosen.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)

                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrRet(0) = "0"
                            StrCommitFld = "0"
                        End If

                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If Not strLclRet(0) = "-1" Then
                                StrCommitFld = "0"
                            End If
                            strMsgID = "V040"
                        End If


                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If

                    ' An empty strMsgID adds no message; a non-empty one appends that key's
                    ' resource text.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")

                    End If

                    ' Final step for every approval code: commit while StrCommitFld is "-1";
                    ' otherwise roll back, but only if the transaction is still open.
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "-1"
                    Else
                        If strtxnflag = "Y" Then objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                    End If


                ElseIf strOPRTN = "R" Then
                    Dim strRejRet As String()
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                    strtxnflag = "Y"
                    strRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If strRejRet(0) = "-1" Then
                        Dim stAdrAuhChk, stAdrUpd As String
                        stAdrAuhChk = "R"
                        stAdrUpd = "N"

                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, stAdrAuhChk, stAdrUpd, strOPRTN, "")
                        If Not strLclRet(0) = "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrRet(0) = "0"
                        End If
                    Else
                        StrCommitFld = "0"
                        StrRet(0) = strRejRet(0)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                End If

                ' Shared reply for the draft, approval and reject branches, and for any tag that
                ' matched no branch; such a tag falls through with no database work.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                ' This runs after the early returns too. A transaction still open after an
                ' exception is rolled back before the connection closes.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Checks the member account for child approval and merges its errors into the caller's
        ''' result. The branch comes from CUS_tCusMst, product and account from CUS_tShrAcctMst of
        ''' the given ds, and the business date from evBusnsDt. When the check returns "0", its slot
        ''' 1 is read as rows of ERRORNO and VALUE. Each row's resource text, filled with its VALUE,
        ''' is appended to strerrmsg as an ERROR, and the ByRef strLclRet receives "0" and the grown
        ''' message.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try

                Dim st, strBsnsDt, strAcNo As String
                Dim dsbenif As DataSet
                Dim error1, errorno As Integer
                Dim strLclmemberaccountRet(2) As String
                strBsnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                ' Overwrites the shared StrBrId and strPrdId fields with values from the given ds.
                ' Row 0 of CUS_tCusMst and CUS_tShrAcctMst must exist.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                strAcNo = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
                strLclmemberaccountRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcNo, strBsnsDt)
                ' When the caller's step has already failed, its message text becomes the base
                ' that child errors are appended to.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If

                dsbenif = New DataSet
                If strLclmemberaccountRet(0) = "0" Then
                    dsbenif = objTDll.FnXMLToDS(strLclmemberaccountRet(1), "")
                    ' error1 is the last row index. An empty error table gives -1, and the loop
                    ' does not run.
                    error1 = dsbenif.Tables(0).Rows.Count - 1
                    For errorno = 0 To error1
                        strLclRet(0) = strLclmemberaccountRet(0)
                        strerrmsg1 = objTDll.FNReadResource(dsbenif.Tables(0).Rows(errorno)("ERRORNO"), strlang, "MSG")
                        st = clsXMLMessage.FnAssgnMsgParam(dsbenif.Tables(0).Rows(errorno)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsbenif.Tables(0).Rows(errorno)("ERRORNO"), "ERROR", st, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Loads data for the screen according to the operation tag, on a connection that is closed
        ''' in Finally. M and V fetch the stored exit details for the employee and exit id, copy the
        ''' termination fields into ds and return their own array. N checks for an existing record
        ''' and, when none is reported, issues a new exit id into dsRtn. G, U and H do nothing.
        ''' Every path other than M and V sets evTaskName to ChkLstBoxLoad and replies from dsRtn.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId")
                ' strCusId holds the employee number in this method.
                strCusId = dsRtn.Tables("SAM_tEmpExit").Rows(0)("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchId") + "|" + dsRtn.Tables("SAM_tEmpExit").Rows(0)("EmpNo")
                Dim StrEmpExitID As String
                StrEmpExitID = dsRtn.Tables("SAM_tEmpExit").Rows(0)("EmpExitID")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn) 'Open the connection
                Select Case strOPRTN
                    Case "M", "V"
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        strLclRet = objdal.FnFetchExtDetl(strUnqID, strCusId, StrEmpExitID)
                        ' On "-1", the first row of the fetched details supplies TerminDt,
                        ' TerminMode, TerminBenefitPay and PayDt for the SAM_tEmpExit row of ds,
                        ' which is the dataset the reply serializes.
                        If strLclRet(0) = "-1" Then

                            Dim dsCus As New DataSet
                            Dim dsTerm As New DataSet
                            Dim dsrel As New DataSet
                            dsrel = objTDll.FnXMLToDS(strLclRet(1), "")
                            Dim dsAddr As New DataSet
                            dsTerm = objTDll.FnXMLToDS(strLclRet(1), "")
                            Dim drwterm As DataRow
                            drwterm = ds.Tables("SAM_tEmpExit").Rows(0)
                            drwterm.Item("TerminDt") = dsTerm.Tables(0).Rows(0).Item("TerminDt")
                            drwterm.Item("TerminMode") = dsTerm.Tables(0).Rows(0).Item("TerminMode")
                            drwterm.Item("TerminBenefitPay") = dsTerm.Tables(0).Rows(0).Item("TerminBenefitPay")
                            drwterm.Item("PayDt") = dsTerm.Tables(0).Rows(0).Item("PayDt")
                            drwterm = Nothing
                        End If

                        ' A fetch status of "0" becomes reply status "1" with validation message
                        ' V017; any other status, "-1" included, becomes "-1". Both paths return
                        ' early and skip the evTaskName change below.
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

                    Case "N"
                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        Dim strnewid As String
                        strnewid = "EXID"
                        ' When FnChkExists answers "-1", its slot 1 goes back unchanged with
                        ' status "1" and no id is generated. Otherwise a new exit id is written
                        ' into dsRtn and the status is "-1".
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "-1" Then
                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        Else
                            ' The new id is "EXID" followed by the next value of the ExID
                            ' sequence, taken with an empty location, so a next value of 42 gives
                            ' "EXID42".
                            dsRtn.Tables("SAM_tEmpExit").Rows(0)("EmpExitID") = strnewid + FnGetAutoNum(strUnqID, "ExID", "")
                            RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                            StrRet(0) = "-1"
                        End If
                    ' These tags do no database work and go straight to the shared reply.
                    Case "G", "U", "H"
                End Select

                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Deletes a customer master record, keyed by BrId and CusID from the first table of the
        ''' request, inside one ReadCommitted transaction. FnCusMstAppChk picks the path: on "-1"
        ''' child records are checked first and any found block the delete; on any other value the
        ''' check is skipped. Both paths remove pending entries for the screen key before the master
        ''' row. StrCommitFld decides commit or rollback, which is reported in slot 0, and slot 1
        ''' carries the reply XML from Ret.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim isTranRequired As Boolean
            Try
                Dim Ret(2) As String
                Dim StrUnRet(2) As String
                Ret(0) = "-1"
                StrUnRet(0) = "-1"
                Dim dsChld As DataSet
                dsChld = New DataSet
                Dim strapprovestat As String = "-1"
                Dim StrValdStr, strdelchk2 As String
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' Keys come from the first table of ds: BrId and CusID are joined as
                ' "branch|customer" into the screen key, which is written into TBLCONTROL with the
                ' menu id. Missing columns or rows throw before the connection opens.
                StrBrId = ds.Tables(0).Rows(0)("BrId")
                strCusId = ds.Tables(0).Rows(0)("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = (ds.Tables(0).Rows(0)("BrId")) + "|" + (ds.Tables(0).Rows(0)("CusID"))
                strTblName = ds.Tables(0).TableName
                ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")
                ' After this second parse, strXml is rebuilt from ds, so FnDelCusMst receives the
                ' dataset's serialized form rather than the original request text.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)    'Convert the  XML message to dataset
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadCommitted)
                ' isTranRequired marks the open transaction, so the Finally block rolls it back if
                ' an exception occurs before the commit or rollback below.
                isTranRequired = True
                ' The master-approval status picks the path. On "-1" the child-record check runs
                ' before anything is deleted; on any other value deletion starts at once.
                strapprovestat = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)

                If strapprovestat = "-1" Then
                    Ret = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                    If Not Ret(0) = "-1" Then StrCommitFld = "0"

                    ' Child records block the delete. Each returned row adds a validation message
                    ' built from its ERRORNO resource filled with its VALUE, and StrCommitFld is
                    ' already "0", so the transaction rolls back.
                    If Not Ret(0) = "-1" Then
                        dsChld = objTDll.FnXMLToDS(Ret(1), "")
                        For IntVald = 0 To dsChld.Tables(0).Rows.Count - 1
                            StrValdStr = objTDll.FNReadResource(dsChld.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                            strdelchk2 = clsXMLMessage.FnAssgnMsgParam(dsChld.Tables(0).Rows(IntVald)("VALUE"), StrValdStr)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsChld.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strdelchk2, "")
                            Ret(0) = "0"
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next
                    Else
                        ' Pending entries for the screen key are removed first, then the master
                        ' row. The Ret(0) values set here only choose the reply text; the caller
                        ' sees StrUnRet(0), which follows StrCommitFld.
                        Ret = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If Not Ret(0) = "-1" Then StrCommitFld = "0"
                        If Ret(0) = "-1" Then
                            Ret = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If Not Ret(0) = "-1" Then StrCommitFld = "0"

                            If Ret(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                Ret(0) = "-1"
                                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                strerrmsg = Ret(1)
                                Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)

                            End If
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            Ret(0) = "1"
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    ' The same removal order as the child-checked path, without the child check.
                    Ret = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If Not Ret(0) = "-1" Then StrCommitFld = "0"
                    If Ret(0) = "-1" Then

                        Ret = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                        If Not Ret(0) = "-1" Then StrCommitFld = "0"
                        If Ret(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            Ret(0) = "-1"
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = Ret(1)
                            Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        Ret(0) = "1"
                        Ret(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
                ' StrUnRet(0) is "-1" after a commit and "0" after a rollback. isTranRequired is
                ' cleared in both cases, so the Finally block does not roll back again.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    isTranRequired = False
                    StrUnRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    isTranRequired = False
                    StrUnRet(0) = "0"
                End If
                ' Only slot 1 is taken from Ret, so status codes such as "1" set above do not
                ' reach the caller.
                StrUnRet(1) = Ret(1)

                Return StrUnRet

            Catch
                Throw
            Finally
                If isTranRequired = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim colnVrvalue As New Collection
                Dim colnVrName As New Collection
                Dim dsItem As New DataSet

                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn) 'Open the connection
                ' For "LCharge", a null PrdID or a CUS_tShrAcctMst table with no rows gives
                ' "Manual". When the column is absent, strPrdId keeps the value already in the
                ' field.
                If strPurpose = "LCharge" Then
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")) Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If

                    ' The parameter name goes into colnVrvalue and its value into colnVrName, and
                    ' the two collections are passed to FnRtnListItem in that argument order.
                    colnVrvalue.Add("@P_PrdID")
                    colnVrName.Add(strPrdId)
                End If
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colnVrName, colnVrvalue)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)
                Return FnRtnListItem
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Answers a change on one screen control named by ctrlname, parsing the request and
        ''' running lookups on its own connection. TXTConstCode looks up the constitution code,
        ''' CBOCustomerType refreshes the member controls, and TXTPrdID validates the product and
        ''' loads its share type, repatriation flag and charge ids. Control states go into dsRtn's
        ''' TBLOMTASK through FntaskMember and Fntask. The reply carries dsRtn, with slot 0 set to
        ''' "0" when a lookup fails.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try

                Dim CmndParameters(2) As String
                Dim dsdirec As New DataSet
                Dim dss As DataSet
                Dim strIndiCode As String
                Dim strConstMsg, strPrdMsg As String
                Dim drwChrg As DataRow
                ' strLclRet(0) is set to "-1" at the start. The constitution branch below looks
                ' up the code and reads ConstType from strLclRet(1) when a row is found.
                strLclRet(0) = "-1"
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' Row 0 of CUS_tCusMst and CUS_tShrAcctMst must exist, since branch, product,
                ' customer id and constitution code are read before any control name is checked.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
                Dim strConstCodeHead As Object
                strConstCodeHead = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strConstCodeHead <> "" And ctrlname = "TXTConstCode" Then
                    strLclRet(1) = objdal.FuncCUS_sSelConstitution(strUnqID, strConstCodeHead)
                    dsdirec = objTDll.FnXMLToDS(strLclRet(1), "")
                    ' A lookup reply with no table or no row counts as an unknown code and takes
                    ' the validation branch.
                    If dsdirec.Tables.Count > 0 AndAlso dsdirec.Tables(0).Rows.Count > 0 Then
                        strLclRet(0) = "-1"
                    Else
                        strLclRet(0) = "0"
                    End If

                    If strLclRet(0) = "-1" Then
                        dsdirec = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Any ConstType other than "Individual" selects the "O" control set. The
                        ' type itself is saved in ConstypeHdn, which the product branch reads
                        ' later.
                        If dsdirec.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            strIndiCode = "I"
                        Else
                            strIndiCode = "O"
                        End If
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dsdirec.Tables(0).Rows(0)("ConstType")
                        ' FntaskMember must run before Fntask, because it removes and recreates
                        ' TBLOMTASK while Fntask only appends rows. For a CustomerType that is
                        ' neither "Member" nor "Non Member", Fntask appends to the TBLOMTASK table
                        ' as it came in the request.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If
                        Call Fntask(dsRtn, , strIndiCode)
                    Else
                        ' Unknown code: message V002 names the ConstCode field by its screen
                        ' caption, and slot 0 becomes "0".
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strConstMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strConstMsg, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If
                End If

                ' A customer-type change uses the "I" control set whatever the constitution type
                ' is.
                If ctrlname = "CBOCustomerType" Then


                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If
                    Call Fntask(dsRtn, , "I")
                End If
                ' Product change: an invalid product adds V002 with the PrdID caption and status
                ' "0". For a valid one, the share-product row sets WhetherRepatriate and ShrType
                ' before FntaskMember reads WhetherRepatriate, and the constitution set comes from
                ' ConstypeHdn.
                If Not strPrdId = "" And ctrlname = "TXTPrdID" Then
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                    If strLclRet(0) = "-1" Then
                        dss = New DataSet
                        dss = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                        ' A reply with no table skips the product fields and control states; a
                        ' table with no row throws on Rows(0).
                        If dss.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dss.Tables(0).Rows(0)("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dss.Tables(0).Rows(0)("PrdShrtDesc")
                            If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                                strIndiCode = "I"
                            Else
                                strIndiCode = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                Call FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                Call FntaskMember(dsRtn, "NonMem")
                            End If
                            Call Fntask(dsRtn, , strIndiCode)
                        End If
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        ' Charge IDs replace the existing ChargeId value with "|" between
                        ' them and no trailing "|". For example, rows C1, C2 and C3 give
                        ' "C1|C2|C3", and a single row gives "C1".
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""

                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    drwChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    drwChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                                Else
                                    drwChrg = dsRtn.Tables("CUS_tAcctCharges").Rows(0)
                                    drwChrg("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                                End If

                            Next
                        End If
                        ' The status stays "-1" for a valid product whether or not charge ids were
                        ' found.
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strPrdMsg = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strPrdMsg, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If

                End If
                ' Slot 1 is replaced by the reply XML on every path. Error text placed in it above
                ' is already in strerrmsg, which the reply carries.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Appends TBLOMTASK rows for the occupation, family and dependant controls, choosing the
        ''' flags by mode and constitution code. Mode "U" or "H" counts as read-only, and "AM" first
        ''' adds rows for TXTConstCode and TXTPrdID. The rows land in the caller's dataset because a
        ''' DataSet is a reference type even when passed ByVal.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                Dim flag As Boolean = False
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                ' AM adds rows that make TXTConstCode and TXTPrdID enabled, visible and read-only,
                ' then continues into the editable set, since AM is not ReadOnly.
                If strmode = "AM" Then

                    FnTaskGroup(ds, "TXTConstCode", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                End If
                ' Flags are passed in the order enable, visible, read-only, row hide, clear.
                ' Editable with "I": enabled and visible. Editable otherwise: disabled, hidden and
                ' row hidden.
                If strmode <> "ReadOnly" Then
                    If strCons = "I" Then

                        FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)

                    Else
                        FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)

                    End If
                Else

                    ' Read-only with "I": disabled, visible and read-only. Read-only otherwise:
                    ' disabled, hidden, read-only and row hidden.
                    If strCons = "I" Then

                        FnTaskGroup(ds, "CBOEducation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)

                    Else
                        FnTaskGroup(ds, "CBOEducation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)


                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Rebuilds TBLOMTASK with the seven control-state columns and a blank first row, then
        ''' appends rows for the member controls. "Mem" shows them, enabled unless the mode is U or
        ''' H, and shows the repatriation controls only when WhetherRepatriate is "Yes". "NonMem"
        ''' hides their rows. Any other type leaves just the blank row.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim flag As Boolean = False
                ' The dataset must already contain TBLOMTASK, since removing a table by a name
                ' that is absent throws.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                Dim newrow As DataRow
                ' Row 0 stays blank: every FnTaskGroup call here passes IsNewDataRow True, which
                ' appends a new row, so control rows start at index 1.
                newrow = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(newrow)
                With ds.Tables("TBLOMTASK").Columns
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With
                Dim TabTask As String = ""
                If strCusType = "Mem" Then
                    TabTask = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    TabTask = "HideMemDet"
                Else
                    TabTask = ""
                End If
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                ' Member view: read-only mode (U or H) disables the controls but keeps the first
                ' six visible; otherwise they are enabled. LBLAcctID and CBOWhetherRepatriate are
                ' marked read-only in both modes.
                If TabTask = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        ' Repatriation controls are shown only when WhetherRepatriate is exactly
                        ' "Yes"; any other value hides their rows.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Else
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                    Else
                        FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Else
                            ' Outside read-only mode, the hidden repatriation controls are still
                            ' marked enabled; they are only invisible, with their rows hidden.
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                    End If
                ElseIf TabTask = "HideMemDet" Then
                    ' The non-member view hides the rows of the member controls it lists, whatever
                    ' strmode is. TTFTXTConstituent gets no row in this view.
                    FnTaskGroup(ds, "TXTAltID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "n"c, "y"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                End If
            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Schema passed to every FuncGetXMLString call in this class and copied to objBL and
        ''' objdal before their writes. Set it before calling any method that parses a request.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return (_ScrXmlSchema)
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Caption XML read by FnReadCaption to name CusID, ConstCode and PrdID in messages, and
        ''' passed to the data layer on update and approval.
        ''' </summary>
        Public Property ScrXmlCaption() As String

            Get
                Return (_ScrXmlCaption)
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set

        End Property
        ''' <summary>
        ''' Returns the next value of the sequence named by Purpose, read from the Value column of
        ''' the first row of the sequence reply. When GetCurrentValue returns an empty string, the
        ''' sequence is initialized first and the value is taken with strPrefx and strSuffx;
        ''' otherwise it is taken with strlocation only.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim currvalue As String
                Dim nextvalue As String

                With objseq
                    currvalue = .GetCurrentValue(strUnqID, Purpose, "") 'Gets the current value


                    ' An empty current value triggers initialization with fixed settings before
                    ' the first value is taken in the same call.
                    If currvalue = "" Then
                        .InitializeSeqProperties(strUnqID, _
                                                 Purpose, _
                                                 1, _
                                                 1, _
                                                 "", _
                                                 "", _
                                                 1, _
                                                 "", _
                                                 "", _
                                                 "", _
                                                 "", _
                                                 0)
                        nextvalue = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")   'after initializing the sequence code is generated and returned
                        FnSeqNoGen = objTDll.FnXMLToDS(nextvalue, "").Tables(0).Rows(0)("Value")
                    Else

                        ' This path passes strlocation but not strPrefx or strSuffx, so the prefix
                        ' and suffix apply only to the first value of a newly initialized
                        ' sequence.
                        nextvalue = .GetNextValue(strUnqID, Purpose, strlocation)  'If currentvalue is not equal to 0 it increments by 1 and returns the value

                        FnSeqNoGen = objTDll.FnXMLToDS(nextvalue, "").Tables(0).Rows(0)("Value")
                    End If
                End With

            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Writes one control's state into the TBLOMTASK table of dsTask: the control id, the
        ''' enable, visible, read-only, row-hide and clear flags, and a focus target. With
        ''' IsNewDataRow True it appends a row and fills it; otherwise it overwrites the last
        ''' existing row.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = vbNullChar, Optional ByVal yRnVisible As Char = vbNullChar, Optional ByVal yRnReadOnly As Char = vbNullChar, Optional ByVal yRnRowHide As Char = vbNullChar, Optional ByVal yRnClearCtl As Char = vbNullChar, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                ' Without IsNewDataRow the last row is overwritten, so the table must have at
                ' least one row. With it, RowCounter becomes Count and a row is appended; for
                ' example, 3 rows give RowCounter 3 and a fourth row.
                Dim RowCounter As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    'To add new Row
                    RowCounter = RowCounter + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= RowCounter Then
                        Dim NewRow As DataRow
                        NewRow = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(NewRow)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("CTLID") = CtlID
                ' A flag left at vbNullChar is stored as an empty string, so every column of the
                ' row gets a value.
                If Not yRnEnable = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("ENABLE") = ""
                End If

                If Not yRnVisible = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("VISIBLE") = ""

                End If

                If Not yRnReadOnly = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("READONLY") = ""
                End If

                If Not yRnRowHide = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = vbNullChar Then
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("CLEARCTL") = ""
                End If

                ' An empty FocusToCtlID compares equal to Nothing in VB string comparison, so it
                ' is stored as an empty string too.
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(RowCounter).Item("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Takes the next value for strPurpose at branch strBrID and passes it back through
        ''' SetNextValue. When that reply's Changed column is not "0", the value it carries replaces
        ''' the one taken. The result is returned, or Nothing when the first reply has no table or
        ''' no row.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsRet, dsAcno As New DataSet
                Dim strActNo As String
                Dim strnewid As String
                With objseq
                    dsRet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsRet.Tables.Count > 0 Then
                        If dsRet.Tables(0).Rows.Count > 0 Then
                            strActNo = dsRet.Tables(0).Rows(0)("Value")
                            dsAcno = objTDll.FnXMLToDS((.SetNextValue(strUnqID, strActNo, strPurpose, "", strBrID)), "")
                            If dsAcno.Tables(0).Rows(0)("Changed") <> "0" Then
                                strActNo = dsAcno.Tables(0).Rows(0)("Value")
                            End If
                            Return strActNo
                        End If
                    End If
                End With
            Catch
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Returns the Value of the first row of GetNextValue's reply, or Nothing when that table
        ''' has no rows. Unlike FnSetAutoNum, it does not call SetNextValue. FnFetchFrmDB uses it
        ''' with purpose "ExID" and an empty branch.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsRet, dsAcno As New DataSet
                Dim strActNo As String
                Dim strnewid As String
                With objseq
                    dsRet = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If dsRet.Tables(0).Rows.Count > 0 Then
                        strActNo = dsRet.Tables(0).Rows(0)("Value")
                        Return strActNo
                    End If
                End With
            Catch
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Stamps one address's ITEMDET table with audit columns chosen by Oprtn and returns it in
        ''' attribute layout. NC, GC and A ask FnChkApprv about the menu and also set purpose, key
        ''' and sub id; MC sets only the last-modified user and date. Creation user and date are
        ''' added for every tag.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim i As Integer
                Dim dsProv As New DataSet
                Dim strValue As String
                Dim tblProvision As New DataTable
                Dim tempstr() As String = New String(2) {}
                Dim straut1 As String
                dsProv = objTDll.FnXMLToDS(strAddsXml, "")

                ' NC/GC: a slot 0 of "0" from FnChkApprv stamps an automatic approval by "Auto" at
                ' AccessdDt. Otherwise the address is marked unapproved and sent to edit, with
                ' approver, date and reject left empty.
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    tempstr = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If tempstr(0) = "0" Then
                        FnAssignToDS(dsProv, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsProv, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsProv, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsProv, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsProv, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' Empty values here only create the columns, because FnAssignToDS writes
                        ' nothing for an empty value.
                        FnAssignToDS(dsProv, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsProv, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsProv, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsProv, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsProv, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(dsProv, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsProv, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsProv, "SUBID", SubID, "ITEMDET")

                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsProv, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsProv, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    tempstr = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If tempstr(0) = "0" Then
                        FnAssignToDS(dsProv, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsProv, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsProv, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsProv, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsProv, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsProv, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsProv, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsProv, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsProv, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsProv, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsProv, "SUBID", SubID, "ITEMDET")
                End If

                ' Every tag, including one matched by none of the branches above, gets the
                ' creation user and date.
                FnAssignToDS(dsProv, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsProv, "CRTDDT", AccessdDt, "ITEMDET")
                strValue = objTDll.FnXMLInAttrFrmt(dsProv)
                Return strValue
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Adds ItmName as a string column when the named table lacks it and, when ItmVal is not
        ''' empty, fills that value into every row. An empty ItmVal never writes a value, whether or
        ''' not the column existed. Tables are looked up by the name in TblNumber, and every call
        ''' here passes "ITEMDET".
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, _
                               ByVal ItmName As String, _
                               ByVal ItmVal As String, _
                               Optional ByVal TblNumber As String = "0")
            Try
                Dim i As Integer
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If Not ItmVal = "" Then
                        DSet.Tables(TblNumber).Rows(inti).Item(ItmName) = ItmVal.ToString
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds ItmName as a string column to the first table and sets it on row 0. The column must
        ''' not already exist, since adding a duplicate name throws, and row 0 must exist.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, _
                                   ByVal ItmName As String, _
                                   ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds strItmName as a string column to the named table when no column has that name, then
        ''' writes strItmVal into every row. An empty value writes nothing, so the column may be
        ''' created while earlier values are kept.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim blnColExists As Boolean = False
            Try
                Dim i As Integer
                For i = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(i).ColumnName = strItmName Then
                        blnColExists = True
                        Exit For
                    End If
                Next
                If Not blnColExists Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If

                For i = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(i).Item(strItmName) = strItmVal.ToString
                    End If
                Next

            Catch
                Throw
            Finally

            End Try
        End Function

    End Class
End Namespace
