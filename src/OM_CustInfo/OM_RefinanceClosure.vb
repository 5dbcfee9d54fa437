' Handles one record of table SAM_tClaim (keyed by RefiId, with RefiAc and ClaimNo) for a screen,
' with the operation tag in an event XML choosing what each public entry point does. FnFetchFrmDB,
' FnSetToDB, FnDeleteFrmDB and FnCallFrmUIEvent each call FnAssgnEvToStr, which parses the XML
' into dsobj and sets the shared fields: mode, user, screen, menu, language, connection key,
' screen XML and primary-key id. The connection opened under strunqid and the other DAL calls
' therefore depend on that call coming first. FnFetchFrmDB reads from the validator, the
' unauthorised store, history, drafts or main tables. FnSetToDB inserts, approves, rejects or
' saves drafts inside transactions. Replies are string arrays whose slot 0 is a status, with "-1"
' on the commit path, and whose slot 1 is reply XML carrying the appended messages.
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONO.BL_CustInfo
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.WELNONOGEN
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDraft
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRValidation

Namespace OM_CustInfo
    ''' <summary>
    ''' Per-request values live in fields rather than locals, so each call on an instance starts
    ''' from whatever the previous call left in them until FnAssgnEvToStr overwrites them.
    ''' </summary>
    Public Class OM_RefinanceClosure
#Region "Class Level Variable Declaration"
        ''' <summary>
        ''' Starts as an empty ERRMSG element, and FuncAppendMessage adds messages to it. Nothing
        ''' shown resets it to this value, so messages build up across calls on one instance unless
        ''' a branch replaces it with a validator reply.
        ''' </summary>
        Private StrErrMsg As String = "<ERRMSG>" & "</ERRMSG>"
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        Private strscreenxml As String
        Private strconn As String
        Private strunqid As String
        Private StrRet(2) As String
        Private strdraft As String
        Private strstatus As String
        ''' <summary>
        ''' Receives the two-slot replies of the validator and the DAL calls. Slot 0 is compared
        ''' with "-1", "0" and "1" to choose the branch.
        ''' </summary>
        Private StrLclRet(2) As String
        Private StrLclBR(2) As String
        '*****************
        Private strmode As String
        Private strCrtdBy As String
        Private strDtTime As String
        Private strScrChangXML As String
        Private strScrMVal As String
        Private strScrID As String
        Private strUsrID As String
        Private strKyFlds As String
        Private strPKID As String
        Private strTblName As String
        Private strid As String
        Private strMsgID As String
        Private strlinkid As String
        Private stropbrid As String
        Private strdispfld As String = ""
        Private strtxnflag As String
        Private strMnuID As String
        Private strxml As String
        Private strxml2 As String
        Private strScrMnVal As String
        Private strlogtime As String
        ''' <summary>
        ''' Filled by FuncGetXMLString from the event XML and passed to every FuncSetXMLString call,
        ''' so replies are built with the same entity values the request came with.
        ''' </summary>
        Private colnEntVar() As Collection
        Private dsnew As New DataSet
        Private dsobj As New DataSet
        Private dsapp As New DataSet
        Private dsby As New DataSet
        Private dsdraft As New DataSet
        Private ds As New DataSet
        Private dsHis As New DataSet
        Private dssel As New DataSet
        Private dsun As New DataSet
        Private dt As New DataTable
        ''' <summary>
        ''' Set True right after each BeginTransaction and False after each commit or rollback. The
        ''' Finally blocks roll back only while it is still True, which happens when an exception
        ''' escapes between begin and commit.
        ''' </summary>
        Private TxnFlag As Boolean
        Private StrMsgParam As String
        Private strerrmsg1 As String
        Private strBrID As String
        Private strPrdID As String
        Private strAcctID As String
        Private strmsgparam1 As String
        Private strmsgparam2 As String
        Private strerrmsgBR As String

        ''' <summary>
        ''' The DAL for this screen. It runs the claim-specific calls: outstanding amount,
        ''' main-table fetch, history, approval, deletion and the claim process.
        ''' </summary>
        Private objdal As New DAL_CustInfo.DAL_RefinanceClosure
        Private objxmlmsg As New clsXMLMessage
        Private objsys As New DAL_WELNONO.clsWELNONO
        Private objWELNONOGEN As New clsWELNONOGEN
        Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
        Private objtheysdll As New StrManip
        Private objdraft As New DAL_Draft
        Private objuna As New TTUnAuthorized
        ''' <summary>
        ''' Owns the connection and transaction. Every call is keyed by strunqid, so a connection
        ''' opened in one method is reached by the later calls in that method through the same key.
        ''' </summary>
        Private objDATxn As New DAComCon
        Private objthedll As New StrManip
        Private objconfig As New CBS_Config
        Private objbl As New BL_RefinanceClosure
        ''' <summary>
        ''' Sequence source used by FnGetAutoNum, FnSetAutoNum, FuncGenCode and FuncGenCodeChk.
        ''' GetNextValue and SetNextValue both return XML that is parsed and read from the first row
        ''' of the first table.
        ''' </summary>
        Private objSeqGen As New DAComCon_SeqCreator
        Private strLang As String
        Private objbr As New ClsBRValidation
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
#End Region
#Region "DB I/F's"
        ''' <summary>
        ''' Parses the event, opens the connection and branches on strmode to build the data shown
        ''' on the screen. Most branches return from inside the Select, and the Finally block closes
        ''' the connection on every exit path, including a rethrown exception.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
            Dim strOp(2) As String
            Dim dsnew As DataSet
            Dim strawiid As String
            Dim StrAns(2) As String
            Dim DsReason As DataSet
            Dim dsForLevel As DataSet
            Dim dsPendLevel As DataSet
            Dim strClaimNo As String
            Dim strClaimLoanID As String
            Dim strClaimRefiID As String
            Dim strClaimRefiAC As String
            Dim RefOS As String
            Dim dsasset As DataSet
            Dim RefOSDA As DataTable
            Dim DsFpReqdOnID As String
            Dim dtFpReqd As String
            Dim StrLclBRTemp As String
            Dim StrACno As String
            Dim StrAcID As String
            Dim StrGLCde As String
            Dim strmsgparam1 As String
            Dim strmsgparam2 As String
            Dim strScrChangXML As String
            Try
                '-- For getting data To FIll in the Change Screen
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                ' Must follow FnAssgnEvToStr, because strunqid and strconn are only set there.
                objDATxn.FuncCreateConnection(strunqid, strconn)
                Select Case strmode
                    Case "N"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        'Validating field charestics from BL 
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                        StrAns = StrLclRet
                        ds = objthedll.FnXMLToDS(strscreenxml)
                        If StrLclRet(0) = "-1" Then
                            ' FnGetAutoNum only calls GetNextValue for these two sequences.
                            ' FnSetToDB later uses FnSetAutoNum, which also calls SetNextValue,
                            ' when the record is actually stored.
                            ds.Tables("SAM_tClaim").Rows(0).Item("RefiAc") = FnGetAutoNum(strunqid, "REFACCTID", "")
                            ds.Tables("SAM_tClaim").Rows(0).Item("ClaimNo") = FnGetAutoNum(strunqid, "REFCLAIM", "")
                            StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrLclRet(1))
                            StrAns(0) = "-1"
                            StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        Else
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            ' The string "Record" is substituted into the V023 message text read
                            ' from resources for the user's language.
                            strmsgparam1 = clsXMLMessage.FnAssgnMsgParam("Record", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgparam1, "")
                            XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            StrAns(0) = "1"
                            StrAns(1) = XMLStr
                        End If
                        Return StrAns

                    ' The screen XML is validated here, not the raw input. On a pass, the
                    ' outstanding amount is fetched and written into the screen data.
                    Case "M"
                        ds = objthedll.FnXMLToDS(strscreenxml)
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)

                        If StrLclRet(0) = "-1" Then
                            strClaimRefiID = ds.Tables("SAM_tClaim").Rows(0).Item("RefiID")
                            strClaimNo = ds.Tables("SAM_tClaim").Rows(0).Item("ClaimNo")
                            strClaimRefiAC = ds.Tables("SAM_tClaim").Rows(0).Item("RefiAc")
                            ' The DAL is looked up by refinance id, claim number and refinance
                            ' account.
                            StrOp = objdal.FnRefinOsamt(strunqid, strClaimRefiID, strClaimNo, strClaimRefiAC)
                            Dim dsnew1 As New DataSet
                            Dim dtable As New DataTable
                            If StrOp(0) = "-1" Then
                                dsasset = objthedll.FnXMLToDS(StrOp(1))
                                ' Copies TotOS from the first row of the DAL's first table into
                                ' TTNTotAmt. For example, a returned TotOS of 2500 comes back to
                                ' the screen as TTNTotAmt 2500.
                                ds.Tables("SAM_tClaim").Rows(0).Item("TTNTotAmt") = dsasset.Tables(0).Rows(0).Item("TotOS")
                                StrAns(0) = "-1"
                                StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Else
                                StrAns(0) = "1"
                                ' When the outstanding-amount lookup does not return "-1", the
                                ' reply carries message V017 with status "1".
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                                StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return StrAns
                            End If
                            Return StrAns
                        ElseIf StrLclRet(0) = "0" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            Return StrLclRet
                        End If
                        ' Reached only when the validator returns something other than "-1" or
                        ' "0". The pending record is looked up by menu id, strScrMVal
                        ' (OprBrID|RefiId) and branch.
                        StrAns = objuna.FnFetchFrmUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrAns(0) = "6" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P009", "PROCESS", objthedll.FNReadResource("P009", strLang, "MSG"), "")
                            StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        ElseIf StrAns(0) = "0" Then
                        Else
                            dsun = objthedll.FnXMLToDS(StrAns(1))
                            ' Slot 1 is XML whose first cell of the first row is itself XML of the
                            ' stored screen, so it is parsed twice to get the screen tables.
                            ds = objthedll.FnXMLToDS(dsun.Tables(0).Rows(0).Item(0))
                            If ds.Tables(0).Rows.Count > 0 Then
                                objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                                StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                Return StrAns
                            End If
                        End If

                    ' Loads the pending record by HDU_PK_ID. The outer XML replaces dsobj, and the
                    ' nested screen XML in its first cell becomes dsun, which is returned with
                    ' status "-1".
                    Case "U"
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        strOp = objuna.FnGETUnAuth(strunqid, strPKID)
                        dsobj = objthedll.FnXMLToDS(strOp(1))
                        dsun = objthedll.FnXMLToDS(dsobj.Tables(0).Rows(0).Item(0))
                        objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "N", "N")
                        strScrChangXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsun, StrErrMsg)
                        StrAns(0) = "-1"
                        StrAns(1) = strScrChangXML
                    ' Here a "-1" from the validator produces message V002, with the parameter
                    ' text "BrID, PrdID, AcctID", and status "1". A "0" passes on the validator's
                    ' own message. The main-table fetch below runs only for any other status.
                    Case "V"
                        Dim DTmain As New DataTable
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        'Validating field charestics from BL 
                        StrLclRet = objbl.FnRecValdtn(strunqid, objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg))
                        If StrLclRet(0) = "-1" Then
                            strerrmsg1 = objthedll.FNReadResource("V002", strLang, "MSG")
                            strmsgparam2 = clsXMLMessage.FnAssgnMsgParam("BrID, PrdID, AcctID", strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V002", "VALIDATION", strmsgparam2, "")
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        ElseIf StrLclRet(0) = "0" Then
                            StrErrMsg = StrLclRet(1)
                            StrLclRet(0) = "1"
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet
                        End If
                        '--To fetch from the main tables for verify mode--'
                        strAcctID = dsobj.Tables("SAM_tClaim").Rows(0).Item("RefiAc")
                        ' RefiAc is passed as the account id alongside the strBrID and strPrdID
                        ' fields.
                        strOp = objdal.Fngetdata(strunqid, strBrID, strPrdID, strAcctID) 'Sending the primary key values fields to DAL
                        ' Any status except "1" counts as found. A "1" gives message P019 built on
                        ' dsobj.
                        If strOp(0) <> "1" Then
                            dssel = objthedll.FnXMLToDS(strOp(1)) 'Retreiving the Values from DB
                            ' A DataTable can belong to only one DataSet, so the control table is
                            ' copied before it is added. This keeps HDU_PK_ID and the other
                            ' control values in the reply.
                            DTmain = dsobj.Tables("TBLCONTROLDEF").Copy
                            dssel.Tables.Add(DTmain)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, "Y", "N", "N")
                            strScrChangXML = objxmlmsg.FuncSetXMLString(colnEntVar, dssel, StrErrMsg)
                            StrAns(1) = strScrChangXML
                            ' The integer -1 is converted implicitly to the string "-1".
                            StrAns(0) = -1
                            Return StrAns
                        Else
                            StrAns(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                            StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrAns
                        End If
                    ' Loads history rows by HDU_PK_ID. A "1" status gives message P019.
                    Case "H"
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        strOp = objdal.FnGetHist(strunqid, strPKID)
                        If strOp(0) <> "1" Then
                            dsHis = objthedll.FnXMLToDS(strOp(1))
                            ' Renaming the first history table to SAM_tClaim lets FuncSetXMLString
                            ' map the rows onto the screen's claim table.
                            dsHis.Tables(0).TableName = "SAM_tClaim"
                            dt = dsobj.Tables("TBLCONTROLDEF").Copy
                            dsHis.Tables.Add(dt)
                            objsys.FnReturnRecStatusEnt(strunqid, strLang, strMnuID, strScrMVal, colnEntVar, strmode, stropbrid, "Y", "N")

                            strScrChangXML = objxmlmsg.FuncSetXMLString(colnEntVar, dsHis, StrErrMsg)
                            StrAns(1) = strScrChangXML
                            StrAns(0) = -1
                            Return StrAns
                        Else
                            StrAns(0) = "1"
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P019", "PROCESS", objthedll.FNReadResource("P019", strLang, "MSG"), "")
                            StrAns(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrAns
                        End If
                    ' Loads a draft by HDU_PK_ID. The outer reply wraps the saved screen XML in
                    ' its first cell.
                    Case "G"
                        Dim DsDraftMain As New DataSet
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        strOp = objdraft.FnGetDraft(strunqid, strPKID)
                        dsdraft = objthedll.FnXMLToDS(strOp(1))
                        DsDraftMain = objthedll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0))
                        ' Writes the key back into the draft's control table. The reply then
                        ' carries the HDU_PK_ID that the GF and GC branches of FnSetToDB read back
                        ' as strPKID.
                        DsDraftMain.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        strScrChangXML = objxmlmsg.FuncSetXMLString(colnEntVar, DsDraftMain, StrErrMsg)
                        StrAns(1) = strScrChangXML
                        StrAns(0) = -1
                End Select
                Return StrAns
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
        ''' <summary>
        ''' Returns the Value column of the first row from GetNextValue without calling
        ''' SetNextValue. If no row comes back, the function ends without a return and yields
        ''' Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsSeq As New DataSet
                Dim dsretval As New DataSet
                Dim strAutovalue As String
                With objSeqGen
                    dsSeq = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsSeq.Tables(0).Rows.Count > 0 Then
                        strAutovalue = dsSeq.Tables(0).Rows(0).Item("Value")
                        Return strAutovalue
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Reads the next value and then calls SetNextValue with it. If the reply's Changed column
        ''' is not "0", its Value replaces the candidate. For example, if GetNextValue gives 1005
        ''' and the reply has Changed 1 and Value 1006, the result is 1006; with Changed 0 the
        ''' result stays 1005. With no table or no row, it returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim dsSeq As New DataSet
                Dim dsretval As New DataSet
                Dim strAutovalue As String
                With objSeqGen
                    dsSeq = objthedll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID))
                    If dsSeq.Tables.Count > 0 Then
                        If dsSeq.Tables(0).Rows.Count > 0 Then
                            strAutovalue = dsSeq.Tables(0).Rows(0).Item("Value")
                            dsretval = objthedll.FnXMLToDS(.SetNextValue(strUnqID, strAutovalue, strPurpose, "", strBrID))
                            If dsretval.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strAutovalue = dsretval.Tables(0).Rows(0).Item("Value")
                            End If
                            Return strAutovalue
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function


        ''' <summary>
        ''' Parses the event and opens the connection, then writes according to strmode. Validation
        ''' runs before any transaction starts. Each branch that begins a transaction commits or
        ''' rolls it back itself, and the Finally block rolls back any transaction still open.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim StrAns(2) As String
            Dim dsnew As New DataSet
            Dim strxml As String
            Dim intStatus As String = "-1"
            Dim StrOp() As String
            Dim strOutput(2) As String
            Dim DSChanged As DataSet
            Dim DSUAth As DataSet
            Dim strBrID As String
            Dim strPrdID As String
            Dim strAcctID As String
            Dim strClaimID As String
            Dim strClaimNo As String
            Dim strClaimAmt As String
            Dim strClaimRefiAc As String
            Dim strClaimAsonDate As String
            Dim DRnew As DataRow
            Dim DSDBdata As DataSet
            Dim IntRowcnt As Integer
            Dim StrTrasType As String
            Dim DtLpft As String
            Dim DtLinex As String
            Dim DStaLJVVfy As DataSet
            Dim CrAcno As String
            Dim DrAcno As String
            Dim StrGLCode As String
            Dim strErrCode As String
            Dim strappuni As String
            Dim strappknown As String
            Dim strnewuni As String
            Dim strnewknown As String
            Dim IntCntFin As Integer
            Dim strSql As String
            Dim strcounterparty As String
            Dim strEncumbID As String
            Dim strApplID As String
            Try
                dsnew = New DataSet
                intStatus = "-1"
                ' Success is assumed up front. Branches that only touch StrLclRet, such as A and R
                ' on success, therefore return "-1" in slot 0.
                StrRet(0) = "-1"
                '-- Special Treatment/Function Call
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strunqid, strconn)
                Select Case strmode
                    ' Handles NC and GC. The screen XML is re-serialised, validated and stored in
                    ' the unauthorised store, and GC also removes the draft it came from.
                    Case "NC", "GC"
                        strnewuni = "N"
                        strnewknown = "Y"
                        ds = objthedll.FnXMLToDS(strscreenxml)
                        XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        'Validating field charestics from BL 
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                        ' The qualifier is needed because the local dsnew hides the field. The
                        ' copy lets the control tables be removed without changing ds.
                        Me.dsnew = ds.Copy
                        Me.dsnew.Tables.Remove("TBLCONTROLDEF")
                        Me.dsnew.Tables.Remove("TBLOMTASK")
                        strxml2 = objthedll.FnDSToXML(Me.dsnew)
                        strxml = objthedll.FnDSToXML(ds)
                        ' Turns escaped brackets back into markup, whether single (&lt;) or double
                        ' (&amp;lt;). For example, "&lt;Row&gt;" and "&amp;lt;Row&amp;gt;" both
                        ' become "<Row>". The order is free, as no pattern contains another.
                        strxml = strxml.Replace("&lt;", "<")
                        strxml = strxml.Replace("&gt;", ">")
                        strxml = strxml.Replace("&amp;gt;", ">")
                        strxml = strxml.Replace("&amp;lt;", "<")


                        If StrLclRet(0) = "-1" Then
                            ' The transaction starts only after the validator passes. The sequence
                            ' updates, the unauthorised insert and the draft delete then commit or
                            ' roll back together.
                            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                            TxnFlag = True
                            StrRet = objuna.FnChkApprv(strunqid, strMnuID)

                            ' The numbers are taken through FnSetAutoNum inside the transaction,
                            ' so a rollback also covers the sequence update if the sequence store
                            ' uses the same connection.
                            ds.Tables("SAM_tClaim").Rows(0).Item("RefiAc") = FnSetAutoNum(strunqid, "REFACCTID", "")
                            ds.Tables("SAM_tClaim").Rows(0).Item("ClaimNo") = FnSetAutoNum(strunqid, "REFCLAIM", "")
                            ' Stores strscreenxml under menu id, OprBrID|RefiId and branch,
                            ' together with the display field, user and event time.
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)

                            If StrLclRet(0) = "-1" Then
                                intStatus = "-1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P020", "PROCESS", objthedll.FNReadResource("P020", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                StrLclRet(0) = "-1"
                            End If
                            If StrLclRet(0) <> "-1" Then
                                intStatus = "0"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V122", "PROCESS", objthedll.FNReadResource("V122", strLang, "MSG"), "")
                            End If
                            ' For GC the draft delete runs inside the same transaction, so a
                            ' failed delete also undoes the insert.
                            If strmode = "GC" Then
                                StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                                If StrLclRet(0) <> "-1" Then
                                    intStatus = "0"
                                End If
                            End If
                            If intStatus = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "-1"
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                                StrRet(0) = "0"
                            End If
                        ElseIf StrLclRet(0) = "1" Then
                            StrMsgParam = "Record"
                            strerrmsg1 = objthedll.FNReadResource("V023", strLang, "MSG")
                            strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V023", "VALIDATION", strmsgparam1, "")
                            StrLclRet(0) = "1"
                        Else
                            StrErrMsg = StrLclRet(1)
                        End If
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        ' This branch returns StrLclRet rather than StrRet. Slot 0 is whatever was
                        ' stored last: the insert result, the draft-delete result for GC, or the
                        ' validator status.
                        Return StrLclRet

                    ' Stores the changed screen in the unauthorised store under a transaction, but
                    ' only after the raw input XML passes the validator.
                    Case "MC"
                        IntRowcnt = 0
                        strnewuni = "Y"


                        strxml = objthedll.FnDSToXML(ds)
                        strxml = strxml.Replace("&lt;", "<")
                        strxml = strxml.Replace("&gt;", ">")
                        strxml = strxml.Replace("&amp;gt;", ">")
                        strxml = strxml.Replace("&amp;lt;", "<")
                        ds = objthedll.FnXMLToDS(strscreenxml)
                        strOutput(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        objbl.ScrXmlSchema = _ScrXmlSchema
                        objbl.ScrXmlCaption = _ScrXmlCaption

                        StrOp = objbl.FnRecValdtn(strunqid, strOutput(1))
                        ' strscreenxml is rebuilt from the parsed ds, and FnInsertUnAuth stores
                        ' this rebuilt string.
                        strscreenxml = objthedll.FnDSToXML(ds)

                        'Validating field charestics from BL 
                        StrLclRet = objbl.FnRecValdtn(strunqid, XMLStr)
                        If StrLclRet(0) = "-1" Then

                            objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                            TxnFlag = True
                            ' Stores strscreenxml. A "-1" adds message P006, and any other result
                            ' sets intStatus to "0" for a rollback.
                            StrLclRet = objuna.FnInsertUnAuth(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strUsrID, strDtTime, strscreenxml)
                            If StrLclRet(0) = "-1" Then
                                intStatus = "-1"
                                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P006", "PROCESS", objthedll.FNReadResource("P006", strLang, "MSG"), "")
                                StrLclRet(1) = StrErrMsg
                                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                                StrLclRet(0) = "-1"
                            Else
                                intStatus = "0"
                            End If
                        Else
                            intStatus = "1"
                        End If
                        If strmode = "GC" Then
                            StrLclRet = objdraft.FnDeleteDraft(strunqid, strPKID)
                            If StrLclRet(0) <> "-1" Then
                                intStatus = "0"
                            End If
                        End If
                        If intStatus = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "-1"
                        ElseIf intStatus = "1" Then
                            StrRet(0) = "1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                    ' Runs the closure through FnRefinCloseApr and removes the pending
                    ' unauthorised record. Both steps are in one transaction, and it commits only
                    ' when both return "-1".
                    Case "A"

                        DSChanged = New DataSet
                        dsnew = New DataSet
                        strappuni = "N"
                        IntRowcnt = 1
                        ds = objthedll.FnXMLToDS(strscreenxml)
                        Me.dsnew = ds.Copy
                        Me.dsnew.Tables.Remove("TBLCONTROLDEF")
                        Me.dsnew.Tables.Remove("TBLOMTASK")
                        strxml2 = objthedll.FnDSToXML(Me.dsnew)
                        ' The key values come from the copy without the control tables. RefiAc,
                        ' ClaimNo and RefiId must be in the first row of SAM_tClaim.
                        strClaimRefiAc = Me.dsnew.Tables("SAM_tClaim").Rows(0).Item("RefiAc")
                        strClaimNo = Me.dsnew.Tables("SAM_tClaim").Rows(0).Item("ClaimNo")
                        strClaimID = Me.dsnew.Tables("SAM_tClaim").Rows(0).Item("RefiId")
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrLclRet = objdal.FnRefinCloseApr(strunqid, strClaimRefiAc, strClaimNo, strClaimID)
                        StrOp = objuna.FnDeleteUnAuth(strunqid, strMnuID, strScrMVal, stropbrid)
                        If StrLclRet(0) = "-1" And StrOp(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                        ' The message is chosen from both the closure and the delete results.
                        If StrLclRet(0) = "-1" And StrOp(0) = "-1" Then
                            ' Message P003 marks the committed case. E014 marks the case where
                            ' either step failed and everything was rolled back.
                            strErrCode = "P003"
                        Else
                            strErrCode = "E014"
                        End If
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, strErrCode, "PROCESS", objthedll.FNReadResource(strErrCode, strLang, "MSG"), "")
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                    ' Saves the whole screen XML as a new draft. StrRet takes the DAL reply
                    ' directly, so its slot 0 is the returned status. P005 is added on "-1" and
                    ' Err001 otherwise.
                    Case "NF"
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrRet = objdraft.FnInsertDraft(strunqid, strMnuID, strScrMVal, stropbrid, strdispfld, strscreenxml, strUsrID, strDtTime)
                        If StrRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "Err001", "validation", objthedll.FNReadResource("Err001", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        End If
                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If

                    ' Overwrites the existing draft identified by HDU_PK_ID from the control
                    ' table. Its messages are P005 on success and E001 on failure.
                    Case "GF"
                        ds = New DataSet
                        strPKID = dsobj.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrRet = objdraft.FnUpdateDraft(strunqid, strPKID, strdispfld, strscreenxml, strUsrID, strDtTime)
                        If StrRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P005", "PROCESS", objthedll.FNReadResource("P005", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                            StrRet(0) = "-1"
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "validation", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            StrRet(1) = StrErrMsg
                            StrRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                        End If
                        If StrRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    ' Marks the pending unauthorised record as rejected by menu id, OprBrID|RefiId
                    ' and branch, inside a transaction.
                    Case "R"
                        Dim strReason As String = "R"
                        Dim XmlRej As String
                        Dim strrejReasonID As Integer = 1
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                        TxnFlag = True
                        StrLclRet = objuna.FnReject(strunqid, strMnuID, strScrMVal, stropbrid)
                        ds = objthedll.FnXMLToDS(strscreenxml)
                        XmlRej = objthedll.FnDSToXML(ds)
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        ' If FnReject does not return "-1", the transaction is rolled back here and
                        ' a failure status is returned.
                        If StrLclRet(0) = "-1" Then
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                            StrLclRet(1) = StrErrMsg
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            If StrLclRet(0) = "-1" Then
                                objDATxn.FuncCommitTransaction(strunqid)
                                TxnFlag = False
                                StrLclRet(0) = "-1"
                            Else
                                objDATxn.FuncRollbackTransaction(strunqid)
                                TxnFlag = False
                            End If
                        Else
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "E001", "ERROR", objthedll.FNReadResource("E001", strLang, "MSG"), "")
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            StrRet(0) = "0"
                        End If
                End Select
                ' This common tail replaces any slot 1 a branch set with a reply built from dsobj
                ' and every message appended so far.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                '--- Process for Rollback, if Transaction Active ---'
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
        ''' <summary>
        ''' Only mode "D" does any work: it deletes through FndeleteAst and commits when that
        ''' returns "-1". For other modes the reply carries the StrLclRet status left by earlier
        ''' calls.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
            Try
                Dim gritm As Integer
                Dim ArrAns(2) As String
                Dim strAssetCode As String
                Dim DSGriddel As DataSet
                Dim strRecID As Boolean = False
                Dim StrAns As String

                FnAssgnEvToStr(strXML, colnEntVar, dsobj)
                ' Reads AssetCode from the table named by strTblName, which is the second table of
                ' the parsed input. A missing column there throws before any transaction starts.
                strAssetCode = dsobj.Tables(strTblName).Rows(0).Item("AssetCode")

                If strmode = "D" Then
                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.ReadCommitted)
                    TxnFlag = True
                    ds = objthedll.FnXMLToDS(strscreenxml)
                    strXML = objthedll.FnDSToXML(ds)
                    '-- Process for deleting Record in Temp tables
                    objdal.ScrXmlSchema = _ScrXmlSchema
                    StrAns = "Y"
                    ' The string "Y" and False are passed along with the screen id and
                    ' OprBrID|RefiId.
                    StrLclRet = objdal.FndeleteAst(strunqid, strScrID, strScrMVal, StrAns, strRecID)
                    If StrLclRet(0) = "-1" Then
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P004", "PROCESS", objthedll.FNReadResource("P004", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg
                        StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                        If StrLclRet(0) = "-1" Then
                            objDATxn.FuncCommitTransaction(strunqid)
                            TxnFlag = False
                            StrLclRet(0) = "-1"
                        Else
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                        End If
                    End If
                End If
                ' The reply is always rebuilt from dsobj, whatever mode ran.
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                ArrAns(0) = StrLclRet(0)
                ArrAns(1) = StrLclRet(1)
                Return ArrAns
            Catch ex As Exception
                Throw
            Finally
                '--- Process for Rollback, if Transaction Active ---'
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
        ''' <summary>
        ''' Adds a string column to the first table and sets it on the first row. The table must
        ''' have a row, and adding an existing column name throws DuplicateNameException.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
        ''' <summary>
        ''' Must be set before the entry points are called, because FnAssgnEvToStr, FnInitPage and
        ''' the validator all parse with _ScrXmlSchema.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal intValue As String)
                _ScrXmlSchema = intValue
            End Set
        End Property
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal intValue As String)
                _ParentScrId = intValue
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal intValue As String)
                _ParentMnuId = intValue
            End Set
        End Property
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal intValue As String)
                _ParentXML = intValue
            End Set
        End Property
#Region "General / Common Function"
        ''' <summary>
        ''' Loads the event XML and fills the class fields that the entry points rely on. The first
        ''' parse fills Coln and DS using the schema, and the second fills ds1, whose first row
        ''' holds the ev* event values.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            '--- Assigning Event Values to Variable ---'
            Try
                DS = New DataSet
                Dim ds1 As New DataSet
                objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, _ScrXmlSchema)
                objxmlmsg.FuncGetXMLString(strXML, ds1, DS, StrErrMsg)
                strScrID = ds1.Tables(0).Rows(0).Item("evScrId")
                strUsrID = ds1.Tables(0).Rows(0).Item("evUsrId")
                strmode = ds1.Tables(0).Rows(0).Item("evOprtnTag")
                strMnuID = ds1.Tables(0).Rows(0).Item("evMnuId")
                strlogtime = ds1.Tables(0).Rows(0).Item("evLogTime")
                strDtTime = ds1.Tables(0).Rows(0).Item("evDateTime")
                strLang = ds1.Tables(0).Rows(0).Item("evUsrBrwLang")
                ' Table order matters: the second table is treated as the record table with
                ' OprBrID, and the first as the claim table with RefiId.
                strTblName = DS.Tables(1).TableName
                Dim strAcctTbl As String = DS.Tables(0).TableName
                ' The connection key is user, screen and event time run together. For example,
                ' user U1 on screen S2 gives U1S2 followed by the time string.
                strunqid = strUsrID & strScrID & strDtTime
                strconn = objconfig.GetCnStr
                ' Keys the record by branch and refinance id joined with a bar. For example,
                ' OprBrID 001 and RefiId R10 give "001|R10".
                strScrMVal = DS.Tables(strTblName).Rows(0).Item("OprBrID") + "|" + DS.Tables(strAcctTbl).Rows(0).Item("RefiId")
                ' strscreenxml is serialised from DS after parsing. The insert, draft and reject
                ' calls store or parse this string rather than the raw input.
                strscreenxml = objthedll.FnDSToXML(DS)
                strPKID = DS.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                stropbrid = ds1.Tables(0).Rows(0).Item("evBrId")
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Returns the next value without calling SetNextValue. GoTo leaves early once a value is
        ''' found, and when no table or row exists the result is Nothing.
        ''' </summary>
        Private Function FuncGenCode(ByVal strunqid As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
            Try
                Dim dsSeq As New DataSet
                Dim dsretval As New DataSet
                Dim strAutovalue As String
                With objSeqGen
                    dsSeq = objthedll.FnXMLToDS(.GetNextValue(strunqid, strPurpose, strBrID))
                    If dsSeq.Tables.Count > 0 Then
                        If dsSeq.Tables(0).Rows.Count > 0 Then
                            strAutovalue = dsSeq.Tables(0).Rows(0).Item("Value")
                            FuncGenCode = strAutovalue
                            GoTo GetDetailsOut
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            End Try
GetDetailsOut:

        End Function

        ''' <summary>
        ''' Uses strunqid from the last FnAssgnEvToStr call, so it depends on an earlier entry-point
        ''' call on the same instance. The list for strPurpose is returned as serialised XML.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                ds = New DataSet
                ObjWELNONO.FuncInitComp()
                ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)

                FnRtnListItem = objthedll.FnDSToXML(ds)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Offers strCurVal to SetNextValue. It returns the reply's Value when Changed is not "0",
        ''' and strCurVal otherwise.
        ''' </summary>
        Private Function FuncGenCodeChk(ByVal strUniqueID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "")
            Try
                Dim dsSeq As New DataSet
                Dim dsretval As New DataSet
                With objSeqGen
                    dsretval = objthedll.FnXMLToDS(.SetNextValue(strUniqueID, strCurVal, strPurpose, "", strBrID))
                    If dsretval.Tables(0).Rows(0).Item("Changed") <> "0" Then
                        FuncGenCodeChk = dsretval.Tables(0).Rows(0).Item("Value")
                    Else
                        FuncGenCodeChk = strCurVal
                    End If
                End With
            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Prepares the empty screen without a database call. It writes the user's branch (evBrId)
        ''' into OprBrID of TBLCONTROL and returns "-1".
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
            Try

                '-- For getting data To FIll in the Change Screen
                Dim ds1 As New DataSet, StrOpt(2) As String
                ds1.DataSetName = "DETAIL"
                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds1, StrErrMsg, _ScrXmlSchema)
                ds1.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(colnEntVar, "evBrId")

                StrOpt(0) = "-1"
                StrOpt(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds1, StrErrMsg)
                Return StrOpt
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Handles server clicks on the two claim-process buttons. The claim fields are read from a
        ''' first parse into ds before FnAssgnEvToStr sets strunqid for the connection.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal blnAllowOverride As Boolean = False)
            Try
                Dim strBrID As String
                Dim strClaimNo As String
                Dim strClaimAmt As String
                Dim strClaimRefiAC As String
                Dim strClaimAsDate As String
                Dim strClaimRefID As String
                Dim strClaimAPPLID As String
                Dim DsObjEx As DataSet
                Dim DsObjLn As DataSet
                Dim DsInsta As DataSet
                Dim dsdtls As DataSet
                Dim strExpID As String
                Dim strExpNo As String
                Dim strExpmst_ctrl As String
                Dim StrPkVal As String
                Dim strstrmode As String
                Dim intstrlen As Integer
                Dim DsGivNew As New DataSet
                Dim strGIVCD As String
                Dim strPriGiv As String
                Dim strGetObje As String
                Dim StrRetData As String
                Dim strplntcd As String
                Dim strpro As String
                Dim strAppid As String
                Dim strsn As String
                Dim strcode As String
                Dim dsnew(2) As String
                Dim Dsgiv As DataSet
                Dim DsDisb As DataSet
                Dim CurDt As String
                Dim TRate As String
                Dim Tenure As String
                Dim IntRowcnt As Integer
                Dim StrAMC As String
                Dim StrMinInt As String
                Dim DrNEWTEnure As DataRow
                Dim DrNewtENuREAMT As DataRow
                Dim strschms As String
                Dim StrgirDet As String
                Dim strDisb As String
                Dim Strins As String
                Dim Applpro As String
                Dim StrAPPlgir As String
                Dim Strapplcif As String
                Dim Strapplinv As String
                Dim Strapplass As String
                Dim StrApplDisb As String
                Dim Issamedt As Boolean
                Dim Strlimtyp As String
                Dim strsqlpro As String
                Dim intseq As String
                Dim strsqlcust As String
                Dim strsqlinv As String
                Dim strsqlass As String
                Dim strcatcode As String
                Dim strsqlcat As String
                Dim dtcode As String
                Dim StrClmStatus As String
                Dim StrRecId As String
                '-- Special Treatment/Function Call
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, _ScrXmlSchema)
                DsObjEx = New DataSet
                DsObjLn = New DataSet
                DsInsta = New DataSet
                DsGivNew = New DataSet
                dsdtls = New DataSet
                Dsgiv = New DataSet
                DsDisb = New DataSet
                Dim dsnew1 As DataSet
                Dim strIntPol As String
                Dim strMaxTnr As String
                Dim intMaxTnr As Integer
                strClaimRefID = ds.Tables("SAM_tClaim").Rows(0).Item("RefiID")
                strClaimNo = ds.Tables("SAM_tClaim").Rows(0).Item("ClaimNo")
                strClaimAmt = ds.Tables("SAM_tClaim").Rows(0).Item("ClaimAmt")
                strClaimRefiAC = ds.Tables("SAM_tClaim").Rows(0).Item("RefiAc")
                strClaimAsDate = ds.Tables("SAM_tClaim").Rows(0).Item("AsonDate")
                objdal.ScrXmlSchema = _ScrXmlSchema
                ' This local hides the strscreenxml field, so the unescaped string stays inside
                ' this method.
                Dim strscreenxml As String = objthedll.FnDSToXML(ds)
                strscreenxml = strscreenxml.Replace("&lt;", "<")
                strscreenxml = strscreenxml.Replace("&gt;", ">")
                strscreenxml = strscreenxml.Replace("&amp;gt;", ">")
                strscreenxml = strscreenxml.Replace("&amp;lt;", "<")
                FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
                strconn = objconfig.GetCnStr
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' BtnClaimProcess
                If ctrlname = "BTNClaimProcess" And Eventname = "ServerClick" Then
                    StrRet = objdal.FnLngetClaimMst(strunqid, strClaimRefID, strClaimNo, strClaimAmt, strClaimRefiAC, strClaimAsDate)
                    If StrRet(0) = "-1" Then
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                    End If
                End If
                If ctrlname = "BTNClaimProcess_new" And Eventname = "ServerClick" Then
                    StrRet = objdal.FnLngetClaimMst(strunqid, strClaimRefID, strClaimNo, strClaimAmt, strClaimRefiAC, strClaimAsDate)
                    If StrRet(0) = "-1" Then
                        StrRet(0) = "-1"
                    Else
                        StrRet(0) = "0"
                    End If
                End If
                ' For any other control or event, StrRet is returned as previous calls left it.
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function


        ''' <summary>
        ''' Copied into the business-rule validator before every FnRecValdtn call, together with the
        ''' schema.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal intValue As String)
                _ScrXmlCaption = intValue
            End Set
        End Property
    End Class
End Namespace
