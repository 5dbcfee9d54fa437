' Backs a share-account screen. It takes the screen's XML, parses it into DataSets and an
' entity-variable collection, and then saves, drafts, rejects, approves, fetches or deletes share
' account records. FnSetToDB, FnFetchFrmDB, FnDeleteFrmDB, FnRtnListItem and FnCallFrmUIEvent each
' start with FnAssgnEvToStr, which fills the shared fields every later step reads: menu, user,
' timestamp, operation tag, language, branch and connection string. The work then branches on the
' operation tag. Records go straight into the master through the DAL when FnChkApprv allows it,
' otherwise into a pending queue through objuna, and drafts go through objdraft. Each entry point
' returns a string array: element 0 holds a status code, with "-1" driving commit in the save
' paths, and element 1 holds the screen XML rebuilt from dsRtn with the collected messages.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONOFRW.FRW.TTSeqCreator
Imports TTDataAccess.FRW.TTDataAccess

Namespace OM_CustInfo
    Public Class OM_ShareAccountInstance

        ''' <summary>
        ''' Supplies the database connection string through GetCnStr, which FnAssgnEvToStr reads
        ''' into strconn on every call.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objBL As New BL_ShareAccountInstance
        Dim objdal As New DAL_ShareAccountInstance
        Dim ObjWELNONO As New clsWELNONO
        Dim objTDll As New StrManip
        Dim objWELNONOGEN As New clsWELNONOGEN
        Dim objXMLMsg As New clsXMLMessage
        Dim objSys As New StrManip
        Dim passval As String
        ''' <summary>
        ''' Entity-variable collections that FuncGetXMLString fills from the incoming XML.
        ''' FnRtnEntColValue and FnChngEntColValues read and change them, and FuncSetXMLString
        ''' writes them back into the outgoing XML, so changes made to them here reach the screen.
        ''' </summary>
        Dim ColnEntVar() As Collection
        ''' <summary>
        ''' Working copy of the parsed screen, filled by FnAssgnEvToStr. The entry points read keys
        ''' (BrID, PrdID, AcctID, CusID, HDU_PK_ID, BusnsDt) from it before building dsRtn.
        ''' </summary>
        Dim ds As DataSet
        Dim dsreturn As DataSet
        ''' <summary>
        ''' Collects the user-visible messages through FuncAppendMessage. It is serialized into
        ''' element 1 of every result, so each branch appends to it or replaces it before the final
        ''' FuncSetXMLString call.
        ''' </summary>
        Dim strerrmsg As String
        Dim _ScrXmlSchema As String
        Dim strconn As String
        Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Three-element result arrays (indexes 0 to 2) shared by the entry points. Element 0
        ''' carries the status code and element 1 the XML or message text.
        ''' </summary>
        Private StrRet(2) As String
        Private strmnuid As String
        Private StrLclRet(2) As String
        Private strCrtdBy As String
        ''' <summary>
        ''' Key for the connection and transaction held by objtxn. It is built in FnAssgnEvToStr
        ''' from user, menu and timestamp, so every objtxn, objuna, objdraft and DAL call in one
        ''' request must use the same value.
        ''' </summary>
        Private strUnqID As String
        ''' <summary>
        ''' Composite key "BrID|CusID" identifying the record in the pending queue. For example,
        ''' BrID "01" and CusID "C7" give "01|C7".
        ''' </summary>
        Private strScrMnVal As String
        ''' <summary>
        ''' Operation tag read from evOprtnTag. It selects the Select Case branch in FnSetToDB,
        ''' FnFetchFrmDB and FnDeleteFrmDB, and it is also passed through to the DAL calls.
        ''' </summary>
        Private strOPRTN As String
        Private tranmode1, tranmode2 As Boolean
        ''' <summary>
        ''' Connection and transaction helper. Calls are keyed by strUnqID, and every entry point
        ''' that opens a connection closes it in its Finally block.
        ''' </summary>
        Private objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        ''' <summary>
        ''' Set to "Y" while a transaction in FnSetToDB is open and to "N" once it is committed or
        ''' rolled back. The Finally block rolls back when it is still "Y", so an exception between
        ''' begin and commit undoes the partial writes.
        ''' </summary>
        Private strtxnflag As String
        Private strScrChangXML As String
        ''' <summary>
        ''' Key taken from TBLCONTROLDEF.HDU_PK_ID. It identifies the draft for GC, GF and G, the
        ''' pending entry for U, and the history record for H.
        ''' </summary>
        Private strPKID As String
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim dsby As New DataSet
        Dim ds1 As New DataSet
        Dim dssupd As New DataSet
        Private strscreenxml As String
        Private strMsgID As String
        Dim dsdraft As New DataSet
        Dim dss As New DataSet
        Dim dssnew As New DataSet
        Dim colparam As Collection
        Dim DsSel As New DataSet
        Private strlang As String
        Dim dsnew As New DataSet
        Dim dt As New DataTable
        Private _ScrXmlCaption As String
        Private strapprove As String
        Private strCrtdDtTime As String
        Private MemType As String
        Dim dsmem As DataSet
        Private StrtblNm As String
        Private StrFldNm As String
        Private StrMsgParam As String
        Private strerrmsg1 As String
        Private MemNo As String
        Private strTblName As String
        Private strPrdId As String
        Private strMemid As String
        Private strbusndt As String
        Private StrOpBrId As String
        ''' <summary>
        ''' Display value from DAcctID, passed to the queue and draft calls with each entry.
        ''' </summary>
        Private StrDispfld As String
        ''' <summary>
        ''' When this is non-empty, the save paths also check and record a pending entry under the
        ''' parent menu, using _ParentXML as that entry's snapshot.
        ''' </summary>
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        Private StrBrId As String
        Private strAcctId As String
        Private Ret(2) As String
        Dim dsDesc As New DataSet
        Private StrRetLcl(2) As String
        Dim dsstat As New DataSet
        ''' <summary>
        ''' Plays the same role as strtxnflag, but for FnDeleteFrmDB: True between begin and commit
        ''' or rollback, so Finally can roll back after an exception.
        ''' </summary>
        Dim TxnFlag As Boolean
        Dim dsRtn As New DataSet
        ''' <summary>
        ''' Commit decision shared by the save and delete branches. It starts at "-1", any failing
        ''' step sets it to "0", and only "-1" leads to a commit.
        ''' </summary>
        Private StrCommitFld As String

        ''' <summary>
        ''' Prepares the screen for a new entry. It parses strXml and stamps the operating branch
        ''' into the master row and the business date and operating branch into TBLCONTROL, taking
        ''' both from the entity variables. It does not call FnAssgnEvToStr, so it relies on the
        ''' ScrXmlSchema property being set and reads its values only from the collection that this
        ''' parse fills. It returns "-1" and the rebuilt XML.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Try
                Dim dsPage As New DataSet
                Dim strReturn(2) As String
                dsPage.DataSetName = "DETAIL"
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsPage, strerrmsg, _ScrXmlSchema)


                ' Assumes both tables exist in the parsed XML and already hold a row 0; the
                ' assignments write into that row rather than adding one.
                dsPage.Tables("CUS_tShrAcctMst").Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsPage.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsPage.Tables("TBLCONTROL").Rows(0)("BusnsDt") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")

                strReturn(0) = "-1"
                strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsPage, strerrmsg)
                Return strReturn
            Catch

                Throw

            End Try
        End Function

        ''' <summary>
        ''' Saves the screen according to the operation tag. NC, GC and MC run validation and then
        ''' either insert a new record or update an existing one. NF and GF insert or update a
        ''' draft, R rejects a pending entry, and A approves one. Every branch that writes begins a
        ''' read-uncommitted transaction, lets each failing step set StrCommitFld to "0", and then
        ''' commits or rolls back once. Finally rolls back anything left open and always closes the
        ''' connection opened before the Select.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal allowoverride As String) As String()
            Dim multchk As String
            Dim StrSaveXml As String
            Dim strcheckby As String
            Dim strapproveby As String
            Dim strReason As String
            Dim StrRejRet() As String
            Dim strscrstatus As String
            Dim arrstrValues() As String
            Dim i As Integer
            Dim fldval1, fldval2 As String

            Try

                ' Reset on every call because the field outlives a call, and a "0" left from an
                ' earlier failed save would otherwise force a rollback here.
                StrCommitFld = "-1"

                'Assigning into all entity enabled(GC and NC)variables or assinging into object property variables(MC)
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                StrDispfld = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("DAcctID")
                ' Builds the queue key from the posted values. It is rebuilt after renumbering
                ' further down, so the key matches the row actually written.
                strScrMnVal = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID") + "|" + ds.Tables("CUS_tShrAcctMst").Rows(0).Item("CusID")
                StrBrId = ds.Tables(0).Rows(0)("BrID")
                strPrdId = ds.Tables(0).Rows(0)("PrdID")
                strAcctId = ds.Tables(0).Rows(0)("AcctID")

                passval = objTDll.FnDSToXML(ds)
                strTblName = ds.Tables(0).TableName
                ' For GC this identifies the draft that is deleted once the record is saved.
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                ' This value from TBLCONTROL replaces the evBusnsDt value that FnAssgnEvToStr
                ' stored, so the screen's own business date is what reaches the DAL.
                strbusndt = ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDt")

                'Get XML String from entity collection(colln entVar) to DS(DsCntrl)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusndt
                ' The connection is opened before the Select, so even the early Return after
                ' failed record validation goes through Finally and closes it.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                Select Case strOPRTN
                    ' FnRecValdtn decides the path: "-1" leads to the new-record insert below and
                    ' "1" leads to the update path in the Else. Any other value writes nothing and
                    ' returns the validator's array with its element 1 replaced by the rebuilt
                    ' XML.
                    Case "NC", "GC", "MC"


                        Dim strReturn1(2) As String

                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objBL.FnRecValdtn(strUnqID, strXml)
                        If StrLclRet(0) = "-1" Then

                            ' A second, record-level check. A "0" here returns at once with the
                            ' validator's message as element 1, before any transaction is begun.
                            strReturn1 = objBL.FnRecordValidation(strUnqID, strXml)
                            If strReturn1(0) = "0" Then
                                StrLclRet(0) = "0"
                                StrLclRet(1) = strReturn1(1)
                                Return StrLclRet
                            End If

                            objdal.ScrXmlSchema = _ScrXmlSchema
                            objdal.ScrXmlCaption = _ScrXmlCaption

                            StrSaveXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                            ' Looks up the product's short description. Its first letter selects
                            ' the numbering sequence used for the new account number.
                            dsmem = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                            MemType = dsmem.Tables(0).Rows(0).Item("PrdShrtDesc")
                            ' Example: a short description starting with "A" reserves from the
                            ' "ASHR" sequence for this branch, and any other first letter uses
                            ' "BSHR".
                            If Left(MemType, 1) = "A" Then

                                ' FnSetAutoNum reads the next number and also writes it back to
                                ' the sequence. The number shown on the screen earlier was only
                                ' peeked by FnGetAutoNum, so another user may have taken it since.
                                strMemid = FnSetAutoNum(strUnqID, "ASHR", dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID"))
                            Else
                                strMemid = FnSetAutoNum(strUnqID, "BSHR", dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID"))

                            End If

                            ' When the reserved number differs from the one on screen, the row
                            ' takes the reserved number, the queue snapshot and key are refreshed,
                            ' and a P010 message tells the user the number that was actually
                            ' assigned.
                            If dsRtn.Tables(0).Rows(0).Item("AcctID") <> strMemid.Trim Then

                                dsRtn.Tables(0).Rows(0).Item("AcctID") = strMemid.Trim
                                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                                strScrMnVal = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID") + "|" + dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("CusID")

                                StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "AcctID")
                                ' The caption is doubled and joined with "|" to fill the message
                                ' parameters of resource P010. The new number is then appended
                                ' after a space.
                                StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam + "|" + StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam + " " + strMemid, "")
                            End If

                            strapprove = ""
                            ' FnChkApprv is asked before the transaction starts. A "0" takes the
                            ' direct-approval insert, and anything else takes the pending insert
                            ' followed by a queue entry.
                            StrLclRet = objuna.FnChkApprv(strUnqID, strmnuid)

                            ' Read-uncommitted transaction. The flag set next makes the Finally
                            ' block roll back if an exception escapes before commit or rollback.
                            tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.rcReadUnCommitted)
                            strtxnflag = "Y"


                            If StrLclRet(0) = "0" Then

                                strapprove = "0"

                                ' Works on a copy because FnAssignToDS adds new columns. Adding
                                ' them to dsRtn would put audit fields into the returned screen
                                ' XML, and a second call would fail on the duplicate column names.
                                dsby = dsRtn.Copy()

                                ' The approval audit columns are stamped from the request's own
                                ' user and timestamp, with "AUTO" as approver, and the record is
                                ' marked approved and not sent to edit.
                                FnAssignToDS(dsby, "LstApprvdDt", strCrtdDtTime)
                                FnAssignToDS(dsby, "LstApprvdBy", "AUTO")
                                FnAssignToDS(dsby, "SendToEdit", "N")
                                FnAssignToDS(dsby, "Approve", "Y")
                                FnAssignToDS(dsby, "CrtdDt", strCrtdDtTime)
                                FnAssignToDS(dsby, "CrtdBy", strCrtdBy)
                                FnAssignToDS(dsby, "Reject", "N")
                                multchk = "Y"

                                ' The copy is serialized together with the entity variables and
                                ' inserted. Any status other than "-1" marks the transaction for
                                ' rollback.
                                StrLclRet = objdal.FuncCUS_sInsShrAccInst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), multchk, allowoverride, strmnuid, strlang, strOPRTN, strbusndt)
                                If StrLclRet(0) <> "-1" Then

                                    StrCommitFld = "0"
                                End If

                            Else

                                ' Pending path: the approver fields are left empty, and the flags
                                ' mark the record as sent to edit and not approved.
                                dsby = dsRtn.Copy()
                                FnAssignToDS(dsby, "LstApprvdDt", "")
                                FnAssignToDS(dsby, "LstApprvdBy", "")
                                FnAssignToDS(dsby, "SendToEdit", "Y")
                                FnAssignToDS(dsby, "Approve", "N")
                                FnAssignToDS(dsby, "CrtdDt", strCrtdDtTime)
                                FnAssignToDS(dsby, "CrtdBy", strCrtdBy)
                                FnAssignToDS(dsby, "Reject", "N")
                                multchk = "N"


                                ' Snapshot of the pending record, stored as the queue entry's XML
                                ' so that a later fetch or approval can rebuild the screen from
                                ' it.
                                strScrChangXML = objTDll.FnDSToXML(dsby)
                                StrLclRet = objdal.FuncCUS_sInsShrAccInst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), multchk, allowoverride, strmnuid, strlang, strOPRTN, strbusndt)



                                If StrLclRet(0) <> "-1" Then

                                    StrCommitFld = "0"
                                End If
                                ' The DAL's message replaces the accumulated text here, so any
                                ' P010 renumbering message added earlier is dropped on this path.
                                strerrmsg = StrLclRet(1)
                                ' The status is compared numerically with 0, so the queue entry is
                                ' written for any nonzero status, "-1" included.
                                If StrLclRet(0) <> 0 Then


                                    'for inserting the acct in unauth table with the sub and parent information
                                    If _ParentMnuId <> "" Then
                                        ' With a parent menu set, the parent's queue is checked
                                        ' first. When it returns "0", a parent entry with
                                        ' _ParentXML is inserted, and the screen's own entry is
                                        ' written only if that parent insert returns "-1". When it
                                        ' returns anything else, only the screen's own entry is
                                        ' written.
                                        StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOpBrId)
                                        If StrLclRet(0) = "0" Then
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, _ParentXML)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"

                                            End If
                                            If StrLclRet(0) = "-1" Then
                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                                                If StrLclRet(0) <> "-1" Then
                                                    StrCommitFld = "0"

                                                End If
                                            Else
                                                ' Reached when the parent insert did not return
                                                ' "-1". Rollback is forced even though its own check
                                                ' above already did so.
                                                StrCommitFld = "0"
                                            End If
                                        Else
                                            StrLclRet = objuna.FnInsertUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"
                                            End If
                                        End If

                                    Else
                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"

                                        End If
                                    End If

                                End If

                            End If


                            ' A save that started from a draft removes that draft inside the same
                            ' transaction, so the record and the draft deletion commit or roll
                            ' back together.
                            If strOPRTN = "GC" Then

                                StrRet = objdraft.FnDeleteDraft(strUnqID, strPKID)

                                If StrRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                            End If

                            ' The message depends on the path taken: P020 after a direct-approval
                            ' insert and P006 after a pending insert, both with status "-1". Any
                            ' failure appends E001 and returns status "0".
                            If StrCommitFld = "-1" Then
                                If strapprove = "0" Then
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"), "")

                                    StrLclRet(1) = strerrmsg
                                    StrLclRet(0) = "-1"
                                Else

                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                                    StrLclRet(1) = strerrmsg
                                    StrLclRet(0) = "-1"
                                End If
                            Else
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                                StrLclRet(0) = "0"

                            End If

                            If StrCommitFld = "-1" Then
                                objtxn.FuncCommitTransaction(strUnqID)
                                strtxnflag = "N"
                            Else
                                objtxn.FuncRollbackTransaction(strUnqID)
                                strtxnflag = "N"
                            End If

                        Else

                            ' Update path. Validation runs again, this time on XML rebuilt from
                            ' dsRtn, which carries the TBLCONTROL business date, rather than on
                            ' the raw request.
                            If StrLclRet(0) = "1" Then

                                objBL.ScrXmlSchema = _ScrXmlSchema
                                objBL.ScrXmlCaption = _ScrXmlCaption
                                StrLclRet = objBL.FnRecValdtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                                ' "0" is a validation failure: its message is kept and nothing is
                                ' written. Only "1" proceeds, and any other value leaves the array
                                ' as returned.
                                If StrLclRet(0) = "0" Then
                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                ElseIf StrLclRet(0) = "1" Then

                                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.rcReadUnCommitted)
                                    strtxnflag = "Y"

                                    ' Unlike the insert path, the approval check here runs after
                                    ' the transaction has begun.
                                    StrLclRet = objuna.FnChkApprv(strUnqID, strmnuid)


                                    If StrLclRet(0) = "0" Then

                                        ' Direct update: the copy gets modification audit columns,
                                        ' and the DAL receives "Y" and "N" as its two flag
                                        ' arguments.
                                        strcheckby = "Y"
                                        multchk = "N"
                                        dsby = dsRtn.Copy()
                                        FnAssignToDS(dsby, "LSTMODDT", strCrtdDtTime)
                                        FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                                        StrLclRet = objdal.FuncCUS_sUpdShrAccInst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strcheckby, multchk, strbusndt, strmnuid, strOPRTN, strlang)

                                        If StrLclRet(0) <> "-1" Then
                                            StrCommitFld = "0"

                                        End If
                                    Else
                                        ' Pending update: the unchanged dsRtn is snapshotted for
                                        ' the queue before any audit columns are added.
                                        strscreenxml = objTDll.FnDSToXML(dsRtn)
                                        ' A fetch status of "0" means the master is updated with
                                        ' flags "Y" and "N" and a new queue entry is inserted,
                                        ' with the same parent-menu handling as the insert path.
                                        ' Any other status updates the existing queue entry
                                        ' through FnUpdateUnAuth and leaves the master untouched.
                                        StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId)

                                        If StrRet(0) = "0" Then

                                            strapproveby = "Y"
                                            strReason = "N"
                                            dsby = dsRtn.Copy()
                                            FnAssignToDS(dsby, "LSTMODDT", strCrtdDtTime)
                                            FnAssignToDS(dsby, "LSTMODBY", strCrtdBy)

                                            ' The DAL receives its flag values only by position.
                                            ' Here they come from strapproveby and strReason, in
                                            ' the same slots that other calls fill from strcheckby
                                            ' and multchk or from strscrstatus.
                                            StrLclRet = objdal.FuncCUS_sUpdShrAccInst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsby, strerrmsg), allowoverride, strapproveby, strReason, strbusndt, strmnuid, strOPRTN, strlang)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"

                                            End If

                                            If _ParentMnuId <> "" Then
                                                StrLclRet = objuna.FnFetchFrmUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOpBrId)
                                                If StrLclRet(0) = "0" Then

                                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, _ParentMnuId, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, _ParentXML)
                                                    If StrLclRet(0) <> "-1" Then
                                                        StrCommitFld = "0"

                                                    End If

                                                    If StrLclRet(0) = "-1" Then

                                                        StrLclRet = objuna.FnInsertUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, strscreenxml)
                                                        If StrLclRet(0) <> "-1" Then
                                                            StrCommitFld = "0"

                                                        End If
                                                    Else
                                                        StrCommitFld = "0"
                                                    End If

                                                Else

                                                    StrLclRet = objuna.FnInsertUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, strscreenxml)
                                                    If StrLclRet(0) <> "-1" Then
                                                        StrCommitFld = "0"

                                                    End If


                                                End If
                                            Else

                                                StrLclRet = objuna.FnInsertUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strCrtdBy, strCrtdDtTime, strscreenxml)
                                                If StrLclRet(0) <> "-1" Then
                                                    StrCommitFld = "0"

                                                End If
                                            End If
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"

                                            End If

                                        Else

                                            StrLclRet = objuna.FnUpdateUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strscreenxml, strCrtdBy, strCrtdDtTime)
                                            If StrLclRet(0) <> "-1" Then
                                                StrCommitFld = "0"

                                            End If
                                        End If

                                    End If

                                    ' A committed update reports P001, and any failing step
                                    ' reports E001 with status "0".
                                    If StrCommitFld = "-1" Then

                                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                                        StrLclRet(1) = strerrmsg
                                        StrLclRet(0) = "-1"

                                    Else
                                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                                        StrLclRet(1) = strerrmsg
                                        StrLclRet(0) = "0"
                                    End If


                                    If StrCommitFld = "-1" Then
                                        objtxn.FuncCommitTransaction(strUnqID)
                                        strtxnflag = "N"
                                    Else
                                        objtxn.FuncRollbackTransaction(strUnqID)
                                        strtxnflag = "N"
                                    End If

                                End If


                            End If


                        End If

                    ' Saves the screen as a new draft without validation. The draft keeps the full
                    ' screen XML, keyed by menu, record key and operating branch.
                    Case "NF"


                        tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.rcReadUnCommitted)
                        strtxnflag = "Y"

                        strscreenxml = objTDll.FnDSToXML(dsRtn)

                        StrLclRet = objdraft.FnInsertDraft(strUnqID, strmnuid, strScrMnVal, StrOpBrId, StrDispfld, strscreenxml, strCrtdBy, strCrtdDtTime)

                        If StrLclRet(0) <> "-1" Then

                            StrCommitFld = "0"

                        End If

                        If StrCommitFld = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(0) = "0"
                        End If

                        If StrCommitFld = "-1" Then
                            objtxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                        End If

                        ' Element 1 is replaced with the rebuilt screen XML, which carries
                        ' strerrmsg inside it, and this branch returns before the common return at
                        ' the end of the method.
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                        Return StrLclRet

                    ' Updates the draft identified by strPKID with the current screen XML and
                    ' display value, then reports P005 or E001 as NF does.
                    Case "GF"

                        tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.rcReadUnCommitted)
                        strtxnflag = "Y"
                        strscreenxml = objTDll.FnDSToXML(dsRtn)
                        StrLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispfld, strscreenxml, strCrtdBy, strCrtdDtTime)
                        If StrLclRet(0) <> "-1" Then

                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P005", "PROCESS", objTDll.FNReadResource("P005", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg
                            StrLclRet(0) = "0"
                        End If
                        If StrCommitFld = "-1" Then
                            objtxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                        Else
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrLclRet


                    ' Rejects a pending entry. The queue is updated first, and only if that
                    ' returns "-1" is the master updated with status "R". Otherwise nothing
                    ' further is written and rollback is forced.
                    Case "R"

                        tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.rcReadUnCommitted)
                        strtxnflag = "Y"

                        StrRejRet = objuna.FnReject(strUnqID, strmnuid, strScrMnVal, StrOpBrId)

                        If StrRejRet(0) = "-1" Then

                            strscrstatus = "R"
                            multchk = "N"
                            StrLclRet = objdal.FuncCUS_sUpdShrAccInst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), allowoverride, strscrstatus, multchk, strbusndt, strmnuid, strOPRTN, strlang)
                            If StrLclRet(0) <> "-1" Then

                                StrCommitFld = "0"
                            End If



                            If StrCommitFld = "-1" Then

                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                            Else

                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                                StrLclRet(1) = strerrmsg
                            End If

                        Else
                            StrCommitFld = "0"
                            ' Keeps the reject call's status, but the commit block below
                            ' overwrites element 0 with "0" anyway.
                            StrLclRet(0) = StrRejRet(0)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrLclRet(1) = strerrmsg

                        End If

                        ' Element 0 is set from the commit decision, so the caller sees "-1" only
                        ' when the transaction was committed.
                        If StrCommitFld = "-1" Then

                            objtxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                            StrLclRet(0) = "-1"
                        Else
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrLclRet(0) = "0"
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrLclRet


                    ' Approves a pending entry. FnApprove returns a result code in element 0 and,
                    ' for code "1", XML in element 1. Each code maps to one message, and codes
                    ' "3", "4" and "5" always roll back.
                    Case "A"

                        strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                        tranmode2 = objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.rcReadUnCommitted)
                        strtxnflag = "Y"


                        ' FnApprove runs inside the transaction, so whatever it writes is undone
                        ' when the decision below ends in rollback.
                        arrstrValues = objuna.FnApprove(strUnqID, strmnuid, strScrMnVal, StrOpBrId, strCrtdBy, strCrtdDtTime)


                        If arrstrValues(0) = "1" Then

                            ' For code "1" the XML holds one row: column 0 is the queued screen
                            ' XML, and the remaining columns are values to lay over it before the
                            ' master is updated.
                            dssupd = objTDll.FnXMLToDS(arrstrValues(1), "")

                            ds1 = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0).Item(0), "")
                            dsnew = ds1.Copy()
                            ' Starts at 1 to skip the snapshot column. For example, with columns
                            ' Snapshot, LstApprvdBy and LstApprvdDt the loop copies indexes 1 and
                            ' 2. FnAssignToDSApp adds any missing column and skips empty values,
                            ' so existing snapshot values survive.
                            For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(i).ToString(), dssupd.Tables(0).Rows(0).Item(i))
                            Next

                            objdal.ScrXmlSchema = _ScrXmlSchema
                            fldval1 = "N"
                            fldval2 = "Y"
                            ' The DAL receives "N" and "Y" as its two flag arguments. The queue
                            ' entry is deleted only after this update returns "-1".
                            StrLclRet = objdal.FuncCUS_sUpdShrAccInst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), allowoverride, fldval1, fldval2, strbusndt, strmnuid, strOPRTN, strlang)

                            If StrLclRet(0) <> "-1" Then

                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then
                                StrLclRet = objuna.FnDeleteUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId)
                            End If
                            If StrLclRet(0) <> "-1" Then

                                StrCommitFld = "0"
                            End If
                            ' P003 is reported only when both the master update and the queue
                            ' deletion returned "-1"; otherwise E001 is reported and the
                            ' transaction rolls back.
                            If StrLclRet(0) = "-1" Then

                                strMsgID = "P003"
                            Else

                                strMsgID = "E001"

                            End If

                        ElseIf arrstrValues(0) = "2" Then

                            ' Code "2" reports P014 but leaves StrCommitFld at "-1", so whatever
                            ' FnApprove wrote is committed.
                            strMsgID = "P014"

                        ElseIf arrstrValues(0) = "3" Then

                            strMsgID = "P007"
                            StrCommitFld = "0"


                        ElseIf arrstrValues(0) = "4" Then

                            strMsgID = "V040"
                            StrCommitFld = "0"

                        ElseIf arrstrValues(0) = "5" Then

                            strMsgID = "P008"
                            StrCommitFld = "0"

                        End If

                        ' One message is appended for whichever code was matched, using the
                        ' resource text for strMsgID in the user's language.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")

                        If StrCommitFld = "-1" Then
                            objtxn.FuncCommitTransaction(strUnqID)
                            strtxnflag = "N"
                            StrLclRet(0) = "-1"
                        Else
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrLclRet(0) = "0"
                        End If
                End Select

                ' Common return for the NC, GC, MC and A branches and for unmatched tags. Element
                ' 1 becomes the rebuilt screen XML.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrLclRet

            Catch
                Throw
            Finally


                ' Rolls back only when a branch began a transaction and never reached its commit
                ' or rollback, for example after an exception. The connection is closed in every
                ' case.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                objtxn.FuncCloseConnection(strUnqID)

            End Try

        End Function
        ''' <summary>
        ''' Loads data for display according to the operation tag. N and M look at the master or the
        ''' pending queue, G loads a draft, U a queued snapshot, H a history row, and V a view read.
        ''' After parsing, it stamps the business date and the account currency from evBrCyId, and
        ''' it opens a connection without a transaction because the branches only read. G, U and H
        ''' return StrLclRet directly, while N, M and V fall through to return StrRet.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()
            Dim strReturn() As String
            Dim strCusID As String
            Dim strReturn1() As String
            Dim dsacctnostat As DataSet
            Dim strappstatus As String
            Dim arruna() As String
            Dim ds_applstatus As DataSet
            Dim i, j, k As Integer
            Try
                strReturn = New String(2) {}
                colparam = New Collection

                'Assigning into all entity enabled(GC and NC)variables or assinging into object property variables(MC)
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                StrDispfld = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("DAcctID")
                strScrMnVal = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID") + "|" + ds.Tables("CUS_tShrAcctMst").Rows(0).Item("CusID")
                StrBrId = ds.Tables(0).Rows(0)("BrID")
                strPrdId = ds.Tables(0).Rows(0)("PrdID")
                strAcctId = ds.Tables(0).Rows(0)("AcctID")
                strCusID = ds.Tables(0).Rows(0)("CusID")


                passval = objTDll.FnDSToXML(ds)
                strTblName = ds.Tables(0).TableName
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strbusndt = ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDt")
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusndt
                ' The account currency comes from the entity variable evBrCyId, so it reflects the
                ' user's branch rather than the posted value.
                dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctCyID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                Select Case strOPRTN
                    ' FnRecValdtn drives the N and M branch. "-1" only fills the description
                    ' fields and returns "-1", "1" looks for an existing record, and any other
                    ' status returns "0" with the validator's message.
                    Case "N", "M"

                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objBL.FnRecValdtn(strUnqID, strXml)

                        If StrLclRet(0) = "-1" Then

                            ' Fetches the branch and customer names. Their columns are renamed to
                            ' DBrId and DCusId, added to dsRtn when missing, and copied into row 0
                            ' so the screen shows descriptions beside the codes. The same block
                            ' recurs in U, H, V and FnCallFrmUIEvent.
                            strReturn = objdal.FnGetDescFld(strUnqID, StrBrId, strCusID)
                            If strReturn(0) = "-1" Then

                                dsDesc = objTDll.FnXMLToDS(strReturn(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tShrAcctMst"
                                dsDesc.Tables("CUS_tShrAcctMst").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tShrAcctMst").Columns("CustomerName").ColumnName = "DCusId"

                                If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DBrId") Then
                                    dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DBrId")

                                End If
                                If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DCusId") Then
                                    dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DCusId")

                                End If

                                dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId")
                                dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId")
                            End If
                            StrRet(0) = "-1"


                        Else

                            If StrLclRet(0) = "1" Then

                                dsacctnostat = New DataSet
                                ' The queue lookup decides the source. "6" only adds message P009,
                                ' any status other than "0" loads the queued snapshot, and "0"
                                ' reads the record from the master tables.
                                StrRet = objuna.FnFetchFrmUnAuth(strUnqID, strmnuid, strScrMnVal, StrOpBrId)
                                If StrRet(0) = "6" Then

                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P009", "PROCESS", objTDll.FNReadResource("P009", strlang, "MSG"), "")
                                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                                ElseIf StrRet(0) <> "0" Then

                                    ds_applstatus = New DataSet

                                    ds_applstatus = objTDll.FnXMLToDS(StrRet(1), "")

                                    ' dsRtn is replaced wholesale by the queued snapshot held in
                                    ' the first cell, so the business date and currency stamped
                                    ' above survive only if the snapshot holds them.
                                    dsRtn = objTDll.FnXMLToDS(ds_applstatus.Tables(0).Rows(0).Item(0), "")

                                    If dsRtn.Tables(0).Rows.Count > 0 Then

                                        ' This call passes StrOpBrId in the seventh argument,
                                        ' where the master-read branch below passes "Y".
                                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strmnuid, strScrMnVal, ColnEntVar, strOPRTN, StrOpBrId, "N", "N")
                                        If strOPRTN = "M" Then

                                            ' For M, the master's SendToEdit, LstModBy and
                                            ' LstModDt are copied into the entity variables
                                            ' evRecModifiedStatus, evModifiedBy and
                                            ' evModifiedDate, so the screen can show the
                                            ' modification state.
                                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strPrdId, strAcctId)

                                            If StrRetLcl(0) = "-1" Then

                                                dsstat = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                                            End If
                                        End If
                                        '-----Call the Task Initialization method

                                        Fntask(dsRtn, strOPRTN)
                                    End If

                                Else

                                    ' Reads the stored rows by branch, product and account. They
                                    ' are renamed ITEMDET and placed in attribute-format XML in
                                    ' SAM_tAddDetl.Address_GrdXml, and the rest of dsRtn stays as
                                    ' posted.
                                    strReturn1 = objdal.FuncCUS_sSelShrAccInst(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID"), dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID"), dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID"))

                                    If strReturn1(0) = "-1" Then

                                        DsSel = objTDll.FnXMLToDS(strReturn1(1), "")
                                        DsSel.Tables(0).TableName = "ITEMDET"

                                        dsRtn.Tables("SAM_tAddDetl").Rows(0).Item("Address_GrdXml") = objTDll.FnXMLInAttrFrmt(DsSel)


                                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusndt
                                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strmnuid, strScrMnVal, ColnEntVar, strOPRTN, "Y", "N", "N")
                                        If strOPRTN = "M" Then

                                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strPrdId, strAcctId)

                                            If StrRetLcl(0) = "-1" Then

                                                dsstat = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                                            End If
                                        End If


                                        StrRet(0) = "-1"


                                    Else
                                        ' No row came back for the key, so status "0" is returned
                                        ' with message V017.
                                        StrRet(0) = "0"
                                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")

                                    End If

                                End If

                            Else
                                StrRet(0) = "0"
                                strerrmsg = StrLclRet(1)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            End If


                        End If


                    ' Loads a draft by strPKID. An empty key returns "-1" with nothing loaded, and
                    ' a failed fetch returns "0" with V017.
                    Case "G"

                        If strPKID <> "" Then

                            StrLclRet = objdraft.FnGetDraft(strUnqID, strPKID)

                            If StrLclRet(0) = "-1" Then

                                dsdraft = objTDll.FnXMLToDS(StrLclRet(1), "")
                                If dsdraft.Tables(0).Rows.Count > 0 Then

                                    ' The draft XML is nested in the first cell of the first row
                                    ' and is parsed a second time to get the screen DataSet.
                                    dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                                    dsRtn = dsdraft.Copy()

                                    ' Restores the draft key, so that a later GF save updates this
                                    ' same draft instead of creating a new one.
                                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                                    Fntask(dsRtn, "")

                                End If

                            Else

                                StrLclRet(0) = "0"
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")

                            End If

                        Else
                            StrLclRet(0) = "-1"
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrLclRet

                    Case "U"

                        ' A key of "-1" means no pending entry was chosen, so V017 is returned
                        ' without a lookup.
                        If strPKID = "-1" Then

                            StrLclRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")

                        Else

                            StrLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)

                            If StrLclRet(0) = "-1" Then

                                dss = objTDll.FnXMLToDS(StrLclRet(1), "")

                                dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")
                                ' Mode "U" makes Fntask lay the controls out read-only.
                                Fntask(dsRtn, strOPRTN)

                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strmnuid, strScrMnVal, ColnEntVar, strOPRTN, StrOpBrId, "N", "N")

                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strPrdId, strAcctId)

                                If StrRetLcl(0) = "-1" Then

                                    dsstat = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                                End If

                                strReturn = objdal.FnGetDescFld(strUnqID, StrBrId, strCusID)
                                If strReturn(0) = "-1" Then

                                    dsDesc = objTDll.FnXMLToDS(strReturn(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tShrAcctMst"
                                    dsDesc.Tables("CUS_tShrAcctMst").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tShrAcctMst").Columns("CustomerName").ColumnName = "DCusId"

                                    If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DBrId")

                                    End If
                                    If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DCusId")

                                    End If

                                    dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId")
                                    dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId")
                                End If


                                StrLclRet(0) = "-1"


                            Else


                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                StrLclRet(0) = "0"

                            End If

                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrLclRet

                    ' Loads a history row keyed by strPKID. The master table in dsRtn is swapped
                    ' for a copy of the result table, renamed CUS_tShrAcctMst so the later lookups
                    ' and Fntask find it.
                    Case "H"

                        DsSel = objTDll.FnXMLToDS(objdal.FuncCus_sSelShrAcctInst_H(strUnqID, strPKID), "")

                        If DsSel.Tables.Count > 0 Then

                            DsSel.Tables(0).TableName = "CUS_tShrAcctMst"

                            dt = DsSel.Tables(0).Copy()

                            ' The copy is needed because a DataTable can belong to only one
                            ' DataSet, and the original still belongs to DsSel.
                            dsRtn.Tables.Remove("CUS_tShrAcctMst")
                            dsRtn.Tables.Add(dt)
                            ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strmnuid, strScrMnVal, ColnEntVar, strOPRTN, "Y", "N", "N")

                            StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strPrdId, strAcctId)

                            If StrRetLcl(0) = "-1" Then

                                dsstat = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                            End If


                            Fntask(dsRtn, strOPRTN)

                            strReturn = objdal.FnGetDescFld(strUnqID, StrBrId, strCusID)
                            If strReturn(0) = "-1" Then

                                dsDesc = objTDll.FnXMLToDS(strReturn(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tShrAcctMst"
                                dsDesc.Tables("CUS_tShrAcctMst").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tShrAcctMst").Columns("CustomerName").ColumnName = "DCusId"

                                If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DBrId") Then
                                    dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DBrId")

                                End If
                                If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DCusId") Then
                                    dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DCusId")

                                End If

                                dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId")
                                dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId")
                            End If

                            StrLclRet(0) = "-1"

                        Else
                            StrLclRet(0) = "0"
                        End If
                        StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        Return StrLclRet

                    ' View mode: a validation "0" returns its message, "-1" returns V017, and any
                    ' other status reads the record through FnViewdata and replaces the master
                    ' table.
                    Case "V"

                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        StrLclRet = objBL.FnRecValdtn(strUnqID, strXml)

                        If StrLclRet(0) = "0" Then

                            strerrmsg = StrLclRet(1)
                            StrRet(0) = "0"

                        ElseIf StrLclRet(0) = "-1" Then

                            StrRet(0) = "0"

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                        Else


                            StrRet = objdal.FnViewdata(strUnqID, StrBrId, strCusID, strlang)
                            If StrRet(0) = "-1" Then

                                dsnew = objTDll.FnXMLToDS(StrRet(1), "")

                                dsRtn.Tables.Remove("CUS_tShrAcctMst")
                                dsRtn.Tables.Add(dsnew.Tables("CUS_tShrAcctMst").Copy())

                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, strmnuid, strScrMnVal, ColnEntVar, strOPRTN, "Y", "N", "N")

                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strPrdId, strAcctId)

                                If StrRetLcl(0) = "-1" Then

                                    dsstat = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsstat.Tables(0).Rows(0).Item("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsstat.Tables(0).Rows(0).Item("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsstat.Tables(0).Rows(0).Item("LstModDt"))
                                End If


                                strReturn = objdal.FnGetDescFld(strUnqID, StrBrId, strCusID)
                                If strReturn(0) = "-1" Then

                                    dsDesc = objTDll.FnXMLToDS(strReturn(1), "")
                                    dsDesc.Tables(0).TableName = "CUS_tShrAcctMst"
                                    dsDesc.Tables("CUS_tShrAcctMst").Columns("BrName").ColumnName = "DBrId"
                                    dsDesc.Tables("CUS_tShrAcctMst").Columns("CustomerName").ColumnName = "DCusId"

                                    If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DBrId") Then
                                        dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DBrId")

                                    End If
                                    If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DCusId") Then
                                        dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DCusId")

                                    End If

                                    dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId")
                                    dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId")
                                End If


                                ' The V branch sets StrLclRet here but the method returns StrRet,
                                ' whose element 0 comes from the FnViewdata result.
                                StrLclRet(0) = "-1"

                            Else
                                strerrmsg = StrRet(1)

                                StrLclRet(0) = "0"

                            End If


                        End If


                End Select

                ' Common return for the N, M and V branches. Only element 1 is rebuilt here, and
                ' element 0 keeps whatever status the branch set.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet

            Catch
                Throw
            Finally


                ' No transaction is opened in this method, so only the connection needs closing.
                objtxn.FuncCloseConnection(strUnqID)
            End Try


        End Function
        ''' <summary>
        ''' Peeks at the next number in a sequence without writing it back, which is why
        ''' FnCallFrmUIEvent can show a candidate account number that FnSetToDB may later replace.
        ''' When the result has no rows, no value is returned and the caller gets Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

            Try
                Dim strvalue As String
                Dim ds, dsSndVal As New DataSet

                With objseq
                    ' GetNextValue returns XML whose first table carries the number in a column
                    ' named Value.
                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                    If ds.Tables(0).Rows.Count > 0 Then

                        strvalue = ds.Tables(0).Rows(0).Item("Value")
                        Return strvalue

                    End If

                End With
            Catch
                Throw

            Finally

            End Try

        End Function
        ''' <summary>
        ''' Deletes a share account. A transaction is begun before the Select, so the Finally block
        ''' rolls back whenever TxnFlag is still True. Only the "D" tag is handled. Pending queue
        ''' entries are removed before the master record, so both deletions commit or roll back
        ''' together.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, ByVal AllowOverride As Boolean) As String()

            Try
                StrRet(0) = "-1"
                StrCommitFld = "-1"

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                StrDispfld = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("DAcctID")
                strScrMnVal = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID") + "|" + ds.Tables("CUS_tShrAcctMst").Rows(0).Item("CusID")
                StrBrId = ds.Tables(0).Rows(0)("BrID")
                strPrdId = ds.Tables(0).Rows(0)("PrdID")
                strAcctId = ds.Tables(0).Rows(0)("AcctID")
                passval = objTDll.FnDSToXML(ds)
                strTblName = ds.Tables(0).TableName

                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                strbusndt = ds.Tables("TBLCONTROL").Rows(0).Item("BusnsDt")

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDt") = strbusndt


                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, TTDataAccess.FRW.TTDataAccess.DAComCon.UdtTransactionLevel.rcReadUnCommitted)
                TxnFlag = True

                Select Case strOPRTN

                    Case "D"

                        objBL.ScrXmlSchema = _ScrXmlSchema
                        objBL.ScrXmlCaption = _ScrXmlCaption
                        ' "-1" deletes directly. Any other validation result first asks
                        ' FnShrAcctseditChk, and deletion proceeds only when it returns "-1".
                        StrLclRet = objBL.FnRecValdtn(strUnqID, strXml)
                        If StrLclRet(0) = "-1" Then

                            ' Queue entries for this record key are removed first, and the master
                            ' row is deleted only when that returns "-1".
                            StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strmnuid, strScrMnVal, strlang)
                            If StrLclRet(0) <> "-1" Then

                                StrCommitFld = "0"
                            End If
                            If StrLclRet(0) = "-1" Then

                                ' The raw request XML and the record key go to FnDelShrAcct. On
                                ' success P002 is appended; on failure the DAL message replaces
                                ' strerrmsg and status becomes "0".
                                StrLclRet = objdal.FnDelShrAcct(strUnqID, strmnuid, strXml, strOPRTN, StrBrId, strPrdId, strAcctId, strlang)
                                If StrLclRet(0) <> "-1" Then

                                    StrCommitFld = "0"
                                End If
                                If StrLclRet(0) = "-1" Then

                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                    StrLclRet(1) = strerrmsg
                                Else

                                    strerrmsg = StrLclRet(1)
                                    StrLclRet(0) = "0"
                                End If
                            End If
                        Else
                            ' Only element 0 is assigned here, so element 1 still holds the
                            ' message from the validation call.
                            StrLclRet(0) = objdal.FnShrAcctseditChk(strUnqID, StrBrId, strPrdId, strAcctId, strlang)

                            If StrLclRet(0) = "-1" Then

                                StrLclRet = objuna.FnDelUnAuthRecs(strUnqID, strmnuid, strScrMnVal, strlang)
                                If StrLclRet(0) <> "-1" Then

                                    StrCommitFld = "0"
                                End If
                                If StrLclRet(0) = "-1" Then

                                    StrLclRet = objdal.FnDelShrAcct(strUnqID, strmnuid, strXml, strOPRTN, StrBrId, strPrdId, strAcctId, strlang)
                                    If StrLclRet(0) <> "-1" Then

                                        StrCommitFld = "0"
                                    End If
                                    If StrLclRet(0) = "-1" Then

                                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                        StrLclRet(1) = strerrmsg
                                    Else

                                        strerrmsg = StrLclRet(1)
                                        StrLclRet(0) = "0"
                                    End If
                                End If
                            End If

                        End If

                        If StrCommitFld = "-1" Then

                            objtxn.FuncCommitTransaction(strUnqID)
                            TxnFlag = False
                        Else

                            objtxn.FuncRollbackTransaction(strUnqID)
                            TxnFlag = False
                        End If
                End Select


                ' The result is copied into StrRet element by element and StrRet is returned, with
                ' element 1 rebuilt from dsRtn.
                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                StrRet(1) = StrLclRet(1)
                StrRet(0) = StrLclRet(0)
                Return StrRet
            Catch

                Throw

            Finally

                If TxnFlag = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)

            End Try

        End Function

        ''' <summary>
        ''' Returns the items of a drop-down list chosen by strPurpose, serialized as DataSet XML.
        ''' The two local collections are passed to ObjWELNONO.FnRtnListItem while still empty, so
        ''' the list depends only on the purpose and the unique ID.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String

            Dim ColnCntrlVar As New Collection
            Dim ColnEntLcl As New Collection
            Dim DsRet As New DataSet
            Dim strret As String

            Try

                ' Called only for its side effects: strUnqID, language and the other shared
                ' fields. The parsed data is not used for the list.
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strxml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                ObjWELNONO.FuncInitComp()
                Select Case strPurpose
                    Case "BSOPR"
                    Case "CY"
                End Select

                DsRet = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnCntrlVar, ColnEntLcl)
                strret = objTDll.FnDSToXML(DsRet)
                Return strret

            Catch
                Throw

            Finally
                ' The finally releases the local reference; the XML string has already been built.
                DsRet = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Handles a UI event on the product field. When the product is valid, it looks up the
        ''' product's member-type data, previews the next account number, sets the repatriation flag
        ''' and share type, lays out the controls for a new entry and fills the description fields.
        ''' An invalid product returns status "0" with a V002 message naming the product field's
        ''' caption.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, ByVal AllowOverride As Boolean)

            Dim strrtn(2) As String
            Dim strCusID As String
            Dim strParam As String

            Try

                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables(0).Rows(0)("BrID")
                strPrdId = dsRtn.Tables(0).Rows(0)("PrdID")
                strAcctId = dsRtn.Tables(0).Rows(0)("AcctID")
                ' CusID is read from ds while the other keys come from dsRtn. Both come from
                ' parsing the same XML.
                strCusID = ds.Tables(0).Rows(0)("CusID")

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                StrLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                If StrLclRet(0) = "-1" Then

                    dsmem = New DataSet
                    dsmem = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")
                    If dsmem.Tables.Count > 0 Then


                        ' The sequence purpose is read from AutoGenPurp here, whereas FnSetToDB
                        ' picks ASHR or BSHR from the first letter of PrdShrtDesc.
                        MemType = dsmem.Tables(0).Rows(0).Item("AutoGenPurp")

                        ' Only a preview: FnGetAutoNum does not write the number back, so the
                        ' account number shown can change when the record is saved.
                        MemNo = FnGetAutoNum(strUnqID, MemType, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("BrID"))
                        ' HasRepatriate becomes WhetherRepatriate, which Fntask reads to show or
                        ' hide the repatriation controls.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsmem.Tables(0).Rows(0).Item("HasRepatriate")
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsmem.Tables(0).Rows(0).Item("PrdShrtDesc")


                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctId") = MemNo
                        ' The display account field is cleared so that it does not show a value
                        ' left from an earlier account.
                        dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DAcctID") = ""
                        Fntask(dsRtn, "N")
                        strrtn = objdal.FnGetDescFld(strUnqID, StrBrId, strCusID)
                        If strrtn(0) = "-1" Then

                            dsDesc = objTDll.FnXMLToDS(strrtn(1), "")
                            dsDesc.Tables(0).TableName = "CUS_tShrAcctMst"
                            dsDesc.Tables("CUS_tShrAcctMst").Columns("BrName").ColumnName = "DBrId"
                            dsDesc.Tables("CUS_tShrAcctMst").Columns("CustomerName").ColumnName = "DCusId"

                            If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DBrId") Then
                                dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DBrId")

                            End If
                            If Not dsRtn.Tables("CUS_tShrAcctMst").Columns.Contains("DCusId") Then
                                dsRtn.Tables("CUS_tShrAcctMst").Columns.Add("DCusId")

                            End If

                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DBrId")
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tShrAcctMst").Rows(0).Item("DCusId")
                        End If

                    End If

                    ' Reached even when the member-type lookup returned no tables; in that case
                    ' the product is treated as valid but no fields change.
                    StrLclRet(0) = "-1"

                Else
                    StrtblNm = "CUS_tShrAcctMst"
                    StrFldNm = "PrdID"
                    StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                    strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")

                    strParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strParam, "")
                    ' This assignment is overwritten by the rebuilt XML just below. The message
                    ' still reaches the caller because strerrmsg is serialized into that XML.
                    StrLclRet(1) = strerrmsg
                    StrLclRet(0) = "0"


                End If

                StrLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrLclRet



            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try
        End Function

        ''' <summary>
        ''' Rebuilds TBLOMTASK, the table of per-control UI instructions, on the caller's DataSet. A
        ''' DataSet is a reference type, so changes made through the ByVal parameter land in the
        ''' caller's object, and callers use that side effect rather than the function result. "U"
        ''' and "H" are mapped to "ReadOnly", "N" and "M" lock the product and account fields, and
        ''' the repatriation controls follow WhetherRepatriate.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "") As DataSet
            Try
                ' Task Defination-------------------------------
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")

                Dim dsrow0 As DataRow

                ' This first row is added before any column exists and is never filled.
                ' FnTaskGroup always appends after it, so row 0 stays blank.
                dsrow0 = ds.Tables("TBLOMTASK").NewRow()
                ds.Tables("TBLOMTASK").Rows.Add(dsrow0)
                With ds.Tables("TBLOMTASK").Columns
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With

                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "N" Or strmode = "M" Then
                    ' Product and account stay visible but are disabled once a record is new or
                    ' being modified; the account number comes from the sequence.
                    FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTAcctID", "n", "y", "n", "n", "n", Nothing, True)
                End If
                If strmode <> "ReadOnly" Then
                    ' Editable modes: "Yes" enables and shows the six repatriation controls, and
                    ' any other value disables and hides them and hides their rows.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If
                Else
                    ' Read-only modes: with "Yes" the landing, leaving and country fields show as
                    ' read-only, and otherwise all six are hidden.
                    If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                    End If

                End If

            Catch ex As Exception

            End Try
            'Sets the tasks for each control in separate rows of the TBLOMTASK table


        End Function

        ''' <summary>
        ''' Writes one control's settings into TBLOMTASK. With IsNewDataRow True it appends a row;
        ''' otherwise it overwrites the last row. Each flag left at Nothing, which for Char is
        ''' Chr(0), is stored as an empty string rather than "n". FnTaskGroup expects TBLOMTASK to
        ''' already have the seven columns Fntask adds.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try

                Dim i As Integer
                ' Example: with the blank row from Fntask the count is 1, so i starts at 0 and
                ' becomes 1 for a new row. Since 1 is not less than the count, a row is appended
                ' at index 1.
                i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    i = i + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                        Dim dsrow As DataRow
                        dsrow = dsTask.Tables("TBLOMTASK").NewRow()
                        dsTask.Tables("TBLOMTASK").Rows.Add(dsrow)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID
                If Not yRnEnable = Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable Else dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
                If Not yRnVisible = Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible Else dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
                If Not yRnReadOnly = Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly Else dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
                If Not yRnRowHide = Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide Else dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
                If Not yRnClearCtl = Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl Else dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
                If Not FocusToCtlID = Nothing Then dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID Else dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""
            Catch
                Throw
            End Try


        End Function

        ''' <summary>
        ''' Reserves the next number: reads it with GetNextValue and writes it back with
        ''' SetNextValue. When the write-back reports Changed other than "0", the value it returns
        ''' is used instead. For example, a read of "105" whose write-back returns Changed "1" and
        ''' Value "106" yields "106". With no tables or rows, no value is returned.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)

            Try
                Dim strvalue As String
                Dim ds, dsSndVal As New DataSet


                With objseq
                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then

                            strvalue = ds.Tables(0).Rows(0).Item("Value")

                            dsSndVal = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strvalue, strPurpose, "", strBrID), "")
                            If dsSndVal.Tables(0).Rows(0).Item("Changed") <> "0" Then

                                strvalue = dsSndVal.Tables(0).Rows(0).Item("Value")

                            End If
                            Return strvalue

                        End If

                    End If
                End With
            Catch
                Throw

            Finally

            End Try

        End Function

        ''' <summary>
        ''' Adds a string column to table 0 and sets it in row 0 only. DataColumnCollection.Add
        ''' throws on a duplicate name, so each name can be added once per DataSet, which is why
        ''' FnSetToDB works on fresh copies.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                'Coln are not added before assigning values to the DS
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Lays a value over every row of table 0. The column is added only when no column matches
        ''' the name exactly, and an empty value leaves existing cells untouched. FnSetToDB uses it
        ''' for approval, so blank fields from FnApprove do not erase snapshot data.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String)
            Dim blnFound As Boolean = False

            Try
                For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                    If DSet.Tables(0).Columns(i).ColumnName = strItmName Then
                        blnFound = True
                        Exit For
                    End If
                Next

                If Not blnFound Then
                    DSet.Tables(0).Columns.Add(strItmName, Type.GetType("System.String"))
                End If

                For i As Integer = 0 To DSet.Tables(0).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(0).Rows(i).Item(strItmName) = strItmVal.ToString
                    End If
                Next
            Catch
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Builds address XML in attribute format with audit and key fields. For NC and GC the
        ''' approval check decides between "Auto" approval values and pending values; MC stamps
        ''' modification audit fields; every call then adds PURPOSE, ID and SUBID. Because the
        ''' columns are added rather than overwritten, the address XML must not already contain
        ''' these names.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String

            Try
                Dim dsAdds As New DataSet
                Dim strReturn() As String
                Dim strXMLReturn As String
                Dim dsReturn As New DataTable
                strReturn = New String(2) {}

                dsAdds = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then

                    strReturn = objuna.FnChkApprv(strUnqID, strmnuid)
                    If strReturn(0) = "0" Then
                        FnAssignToDSAdd(dsAdds, "LSTAPPRVDBY", "Auto")
                        FnAssignToDSAdd(dsAdds, "LSTAPPRVDDT", AccessdDt)
                        FnAssignToDSAdd(dsAdds, "APPROVE", "Y")
                        FnAssignToDSAdd(dsAdds, "REJECT", "N")
                        FnAssignToDSAdd(dsAdds, "SENDTOEDIT", "N")
                    Else
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", "")
                        FnAssignToDS(dsAdds, "APPROVE", "N")
                        FnAssignToDS(dsAdds, "REJECT", "")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "Y")
                    End If

                    FnAssignToDSAdd(dsAdds, "CRTDBY", AccessdBy)
                    FnAssignToDSAdd(dsAdds, "CRTDDT", AccessdDt)

                ElseIf Oprtn = "MC" Then

                    FnAssignToDSAdd(dsAdds, "LSTMODBY", AccessdBy)
                    FnAssignToDSAdd(dsAdds, "LSTMODDT", AccessdDt)

                End If

                FnAssignToDSAdd(dsAdds, "PURPOSE", Purp)
                FnAssignToDSAdd(dsAdds, "ID", KeyFldID)
                FnAssignToDSAdd(dsAdds, "SUBID", SubID)

                strXMLReturn = objTDll.FnXMLInAttrFrmt(dsAdds)

                Return strXMLReturn

            Catch
                Throw
            End Try


        End Function

        ''' <summary>
        ''' Does the same as FnAssignToDS: adds a string column to table 0 and sets it in row 0,
        ''' throwing if the column already exists.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                'Coln are not added before assigning values to the DS
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Parses the request and loads the shared fields that every later step reads. It must run
        ''' before any objtxn call because it builds strUnqID and strconn. The collection it fills
        ''' is the ColnEntVar field itself, so the Coln parameter only matters because callers pass
        ''' that same field. Example: user "U1", menu "M5" and timestamp "T 9" give strUnqID
        ''' "U1M5T9" after spaces are removed.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsOut As DataSet)
            Try

                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsOut, strerrmsg, _ScrXmlSchema)
                strmnuid = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strUnqID = strCrtdBy + strmnuid + strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                StrOpBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' The entry points overwrite this with the BusnsDt column of TBLCONTROL right
                ' after this call.
                strbusndt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                strconn = objBbkConfig.GetCnStr


            Catch objErr As Exception
                Throw
            End Try
        End Function

        Public Property ParentScrId As String
            Get
                Return _ParentScrId
            End Get
            Set(value As String)
                _ParentScrId = value
            End Set
        End Property

        ''' <summary>
        ''' When set, the save paths in FnSetToDB also record a pending entry under this parent menu
        ''' before the screen's own entry.
        ''' </summary>
        Public Property ParentMnuId As String
            Get
                Return _ParentMnuId
            End Get
            Set(value As String)
                _ParentMnuId = value
            End Set
        End Property
        ''' <summary>
        ''' Snapshot XML stored with the parent menu's pending entry.
        ''' </summary>
        Public Property ParentXML As String
            Get
                Return _ParentXML
            End Get
            Set(value As String)
                _ParentXML = value
            End Set
        End Property

        ''' <summary>
        ''' Schema passed to every FuncGetXMLString parse and copied to the BL and DAL objects
        ''' before validation and writes, so it must be set before any entry point is called.
        ''' </summary>
        Public Property ScrXmlSchema As String


            Get
                Return _ScrXmlSchema
            End Get

            Set(value As String)
                _ScrXmlSchema = value
            End Set

        End Property
        ''' <summary>
        ''' Caption source for message parameters, read through FnReadCaption when naming a field in
        ''' P010 and V002 messages.
        ''' </summary>
        Public Property ScrXmlCaption As String


            Get
                Return _ScrXmlCaption
            End Get

            Set(value As String)
                _ScrXmlCaption = value
            End Set

        End Property


    End Class
End Namespace
