' Drives the server side of one customer master screen. Each public entry point parses the
' screen's request XML into DataSets and a collection of environment values, then opens a
' connection named by a per-request key. It returns a two-element string array: a status code
' first, then the screen XML with any appended messages. FnSetToDB saves, drafts, approves or
' rejects according to the operation tag, FnFetchFrmDB loads a record, FnDeleteFrmDB deletes one,
' and FnCallFrmUIEvent reacts to single field changes. Save and delete work inside one
' serializable transaction that commits only while every step reports "-1". Fntask, FntaskMember
' and FnTaskGroup append rows to the TBLOMTASK table that tell the screen which controls to
' enable, show, lock or hide; request key, session values and working DataSets are instance
' fields, so FnAssgnEvToStr must run first in every entry point.
Option Explicit On
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONO.CUS.DAL

Namespace OM_CustInfo

    Public Class OM_CDSCRecon

        ''' <summary>
        ''' Supplies the connection string that FnAssgnEvToStr stores in strconn for every later
        ''' FuncCreateConnection call.
        ''' </summary>
        Dim objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objBL As New WELNONO.BL_CustInfo.BL_CDSCRecon
        Dim objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft
        Dim objdal As New WELNONO.DAL_CustInfo.DAL_CDSCRecon
        Dim objdalcom As New WELNONO.CUS.DAL.clsDAL_CusComFunctions
        Dim ObjWELNONO As New WELNONO.DAL_WELNONO.clsWELNONO
        Dim objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Dim objWELNONOGEN As New WELNONO.WELNONOGEN.clsWELNONOGEN
        Dim objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
        ''' <summary>
        ''' Connection and transaction manager. Every call passes strUnqID, which names the
        ''' connection and transaction for the request, and each entry point closes that connection
        ''' in its Finally block whatever happens.
        ''' </summary>
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon
        Dim objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
        Dim objadd As New DAL_Address
        ''' <summary>
        ''' Environment values (user, menu, branch, business date, language, operation tag and the
        ''' like) parsed from the request by FuncGetXMLString. They are read with FnRtnEntColValue,
        ''' changed with FnChngEntColValues and written back into the response by FuncSetXMLString,
        ''' so changes made here reach the screen.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Private _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        ''' <summary>
        ''' Snapshot of dsRtn as XML that is stored in the pending-approval record; the modify path
        ''' also uses it as scratch space for address XML.
        ''' </summary>
        Private strScrChangXML As String
        Private _ScrXmlCaption As String
        Private _ParentScrId As String
        Private strCrtdBy As String
        Private StrMnuId As String
        Private strerrmsg1 As String
        Private SelectedItems As String
        Private StrChrgId As String
        Private strapprove As String
        Private strPKID As String
        Private StrBrId As String
        Private strchecksum As String
        ''' <summary>
        ''' Commit flag for the open transaction. It is set to "-1" at the start of a save or delete
        ''' and switched to "0" by any step whose result code is not "-1"; the final commit or
        ''' rollback is chosen from it.
        ''' </summary>
        Private StrCommitFld As String
        Private stradd As String
        Private strCrtdDtTime As String
        Private strerrmsg As String
        Private strlang As String
        Private strTblName As String
        Private strOPRTN As String
        ''' <summary>
        ''' Per-request key built in FnAssgnEvToStr from user, menu and timestamp. It names the
        ''' connection and transaction for objtxn and is passed to the sequence, draft,
        ''' pending-record and data-layer calls.
        ''' </summary>
        Private strUnqID As String
        Private strScrMnVal As String
        ''' <summary>
        ''' Message code chosen in the approve path. As an instance field it keeps its value between
        ''' calls on the same object.
        ''' </summary>
        Private strMsgID As String
        Private StrFldNm As String
        Private StrtblNm As String
        Private mode As String
        Private strconn As String
        Private strPrdId As String
        Private StrDispFld As String
        Private strCusId As String
        Private StrMsgParam As String
        Private strscreenxml As String
        Private StrOprBrId As String
        ''' <summary>
        ''' Holds "Y" while a transaction begun in FnSetToDB is open. The Finally block rolls back
        ''' when it is still "Y", so every normal exit sets it to "N" right after its own commit or
        ''' rollback.
        ''' </summary>
        Private strtxnflag As String
        Private strScrID As String
        Private tranmode1 As Boolean
        ''' <summary>
        ''' FnDeleteFrmDB uses this as its open-transaction flag: True right after the begin, False
        ''' after commit or rollback. Its Finally block therefore rolls back only when an exception
        ''' cut the work short.
        ''' </summary>
        Private tranmode2 As Boolean

        ''' <summary>
        ''' Working copy of the screen parsed from the request. Most paths change it in place and
        ''' serialize it as the response.
        ''' </summary>
        Dim dsRtn As New DataSet
        Dim dsBy As New DataSet
        ''' <summary>
        ''' Second parse of the same request, filled by FnAssgnEvToStr. Save paths read the grid XML
        ''' from it exactly as sent, and delete works on it alone.
        ''' </summary>
        Dim ds As New DataSet
        Dim DsSel As New DataSet
        Dim dss As New DataSet
        Dim dsdraft As New DataSet
        Dim dsChrgTmp As New DataSet
        Dim dsnew As New DataSet
        Dim DsObj As New DataSet

        Dim dsAddRef As New DataSet
        ''' <summary>
        ''' Scratch DataSet whose single ITEMDET row carries one address at a time to
        ''' FnAssignAddsToDS.
        ''' </summary>
        Dim dsAdd As New DataSet
        Dim dsDesc As New DataSet
        Dim dssnew As New DataSet
        Dim dssupd As New DataSet

        Dim dsreturn As New DataSet
        Dim DRW As DataRow
        Dim dradd As DataRow
        ''' <summary>
        ''' Result arrays use one pattern throughout: element 0 is a status code and element 1 is
        ''' XML (data or messages). They are fields, so a path that leaves element 0 unset returns
        ''' whatever an earlier call on this instance left there.
        ''' </summary>
        Dim StrRet(2) As String
        Dim StrUnRet(2) As String
        Dim StrAddRet(2) As String
        Dim StrRetLcl(2) As String
        Dim strChargeID(2) As String
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        Dim strLclRet(2) As String
        Dim strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        Dim inti As Integer
        Dim IntVald As Integer

#Region "Page Initialization"
        ''' <summary>
        ''' Builds the blank screen for a new customer. It fills default values and the individual
        ''' constitution, then returns "-1" with the screen XML. Exceptions pass to the caller
        ''' unchanged, and the connection is closed either way.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim dsal As New DataSet
            Dim strReturn(2) As String
            Try
                dsal.DataSetName = "DETAIL"
                ' Must run first: it fills ColnEntVar, strconn and strUnqID, which the lines below
                ' and the connection call rely on.
                FnAssgnEvToStr(strXml, ColnEntVar, dsal)
                Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' The record's branch and the operating branch both default to the user's current
                ' branch (evBrId); the business date comes from evBusnsDt.
                dsRtn.Tables("CUS_tCusMst").Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Fixed starting values for income tax, occupation, date of birth and the first
                ' submitted ID. A new record keeps them unless the user changes them.
                dsRtn.Tables("CUS_tCusMst").Rows(0)("IncTaxReq") = "Not-Avail"
                dsRtn.Tables("CUS_tCusMst").Rows(0)("Occupation") = "Not-Avail"
                dsRtn.Tables("CUS_tCusMst").Rows(0)("DOB") = "01-01-1900"
                dsRtn.Tables("CUS_tMemSubmittedId").Rows(0)("IdNo") = "0"
                dsRtn.Tables("CUS_tMemSubmittedId").Rows(0)("IdShrtDescr") = "Not Avail"
                ' The connection is opened only now, for the constitution lookup; the Finally
                ' block closes it even if the lookup throws.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' Takes the first row of the individual-constitution lookup. Code and name go to
                ' the screen, and ConstType goes to the hidden ConstypeHdn field that later picks
                ' the individual or other layout. An empty result throws on the Rows(0) access.
                DsObj = objTDll.FnXMLToDS(objdal.Fn_CUS_sConstIndividual(strUnqID), "")
                dsRtn.Tables(0).Rows(0)("ConstCode") = DsObj.Tables(0).Rows(0)("CONSTCODE")
                dsRtn.Tables(0).Rows(0)("DConstCode") = DsObj.Tables(0).Rows(0)("CONSTNAME")
                dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = DsObj.Tables(0).Rows(0)("ConstType")
                strReturn(0) = "-1"
                strReturn(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strReturn
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

#Region "Configuration Properties"
        'ParentScrId Property
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property
        'ParentMnuId Property
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property
        'ParentXML Property
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

#End Region

#Region "Assinging collection to string"
        ''' <summary>
        ''' Parses the request into DS and the environment collection, then copies session values
        ''' into fields. strUnqID joins user, menu and timestamp and drops spaces: user "U1", menu
        ''' "M5" and timestamp "12 30" give "U1M51230". The function sets no return value; callers
        ''' rely only on its side effects.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                strconn = objBbkConfig.GetCnStr
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                ' Spaces are removed from the whole key, so a space inside the user or menu value
                ' disappears too.
                strUnqID = Replace(strUnqID, " ", "")

            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region

#Region "Autonumber handling routines"
        ''' <summary>
        ''' Reserves the next number for a purpose. It reads the next value, writes it back with
        ''' SetNextValue, and if the sequence reports Changed other than "0" takes the Value that
        ''' call returned. For example, GetNextValue gives "105"; if SetNextValue answers Changed
        ''' "1" with Value "106", the result is "106". With no table or no row the function ends
        ''' without a value and returns Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
            Dim objSeqDs As New DataSet
            Dim strCurrValue As String
            Dim dstSeqRet As New DataSet
            Try
                With objseq
                    objSeqDs = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If objSeqDs.Tables.Count > 0 Then
                        If objSeqDs.Tables(0).Rows.Count > 0 Then
                            strCurrValue = objSeqDs.Tables(0).Rows(0)("Value")
                            dstSeqRet = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strCurrValue, strPurpose, "", strBrID), "")
                            ' The SetNextValue result is read without a table check, so that call
                            ' must return at least one table and row.
                            If dstSeqRet.Tables(0).Rows(0)("Changed") <> "0" Then
                                'Sequence is updated
                                strCurrValue = dstSeqRet.Tables(0).Rows(0)("Value")
                            End If
                            Return strCurrValue
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Reads the next value for a purpose without calling SetNextValue. FnFetchFrmDB uses it to
        ''' show a number on a new screen, while the ID actually stored comes from FnSetAutoNum
        ''' during the save. A result with no table throws on Tables(0); no row gives Nothing.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
            Dim objSeqDs As New DataSet
            Dim strCurrValue As String
            Dim dstSeqRet As New DataSet

            Try
                With objseq
                    objSeqDs = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If objSeqDs.Tables(0).Rows.Count > 0 Then
                        strCurrValue = objSeqDs.Tables(0).Rows(0)("Value")
                        Return strCurrValue

                    End If
                End With
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function
#End Region

#Region "Assign various value to DataSet"

#Region "Function call on clicking Save/Accept/Reject/Delete etc Buttons"
        ''' <summary>
        ''' Saves the screen according to the operation tag: NC or GC create (GC from a draft), MC
        ''' modify, NF and GF insert or update a draft, A approves and R rejects a pending record.
        ''' Element 0 of the result is "-1" on success and "0", or a reject code, on failure;
        ''' element 1 is the screen XML with messages. Checksum and key validation failures return
        ''' before any transaction begins. The Finally block rolls back a transaction still marked
        ''' open and always closes the connection.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Dim dsO As New DataSet
                Dim DSGeneral As New DataSet
                Dim DSMemBerDml As New DataSet
                Dim dsClone As New DataSet
                Dim i As Integer
                Dim StrTotalAdd As String
                Dim StrAddressXml As String
                Dim intTotAdd As Integer
                Dim intNewIncr As Integer
                Dim strConstype As String
                Dim intNewID As Integer
                Dim strAutonumSeq As String
                Dim InitialCnt As Integer
                Dim strApproveLcl As String
                Dim strApproveLcl1 As String
                Dim strShrType As String
                Dim strlvl As String
                Dim strOldCusId As String
                Dim strResult As String

                ' Instance fields carry over from earlier calls, so the commit flag and approval
                ' marker are reset and dsAdd renewed before each save.
                strResult = "0"
                StrCommitFld = "-1"
                strapprove = ""
                dsAdd = New DataSet
                ' Two parses of one request: ds keeps the grids as sent, while dsRtn is changed in
                ' place and becomes the response.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
                strCusId = dsRtn.Tables(0).Rows(0)("CusID")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Screen key of branch and customer joined by "|": BrId "001" and CusID "45" give
                ' "001|45". The pending-approval and draft calls find the record by this key.
                strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("CusID")
                strTblName = dsRtn.Tables(0).TableName
                dsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                dsRtn.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
                ' The last name is the display text stored with draft and pending records.
                StrDispFld = dsRtn.Tables("CUS_tCusMst").Rows(0)("MemLName")
                strAutonumSeq = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                ' Opened for every tag; the Finally block closes it, including after the early
                ' validation returns.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    strchecksum = ""
                    ' Duplicate-detection key: first two and last two letters of the last name,
                    ' date of birth without dashes and the first letter of gender. Last name
                    ' "ABCDEF", DOB "01-01-1900" and gender "Male" give "ABEF01011900M". A last
                    ' name shorter than two letters yields a shorter key.
                    strchecksum = Left(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName"), 2) + Right(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName"), 2) + Replace(dsRtn.Tables("Cus_tCusMst").Rows(0)("DOB"), "-", "") + Left(dsRtn.Tables("Cus_tCusMst").Rows(0)("Gender"), 1)
                    dsRtn.Tables("Cus_tCusMst").Rows(0)("CheckSum") = strchecksum
                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' FnChkSum answering "0" means another customer has the same key. Without
                    ' override that result goes straight back to the screen. With override the
                    ' found row's SNo plus one becomes this record's SNo, so SNo 2 gives 3.
                    StrRet = objBL.FnChkSum(strUnqID, strXml, strCusId, AllowOverride)

                    If StrRet(0) = "0" Then
                        ' AllowOverride is a String here, so VB converts it for the comparison;
                        ' "True" passes and "False" returns the duplicate result.
                        If AllowOverride = True Then
                            DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                            If DsSel.Tables.Count > 0 Then
                                strOldCusId = DsSel.Tables(0).Rows(0)("CheckSum")
                                intNewIncr = DsSel.Tables(0).Rows(0)("SNo") + 1
                                dsRtn.Tables(0).Rows(0)("SNo") = intNewIncr
                            End If
                        Else
                            Return StrRet
                        End If
                    End If
                    ' Key validation on the screen as it now stands; a "0" result returns its
                    ' messages before anything is written.
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        Return strLclRet
                    End If
                    ' From here every write is made inside one serializable transaction named by
                    ' strUnqID.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    ' The customer ID is drawn from the "CUS" sequence only now, after the
                    ' transaction has begun, and replaces whatever CusID the screen held.
                    strAutonumSeq = FnSetAutoNum(strUnqID, "CUS", "")
                    dsO = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")), "")
                    strConstype = dsO.Tables(0).Rows(0)("ConstType")
                    strShrType = dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType")
                    ' Collapses the share type to one letter: ASRep, ASNonRep and ASInst give "A",
                    ' BS gives "B", and anything else gives "N".
                    If strShrType = "ASRep" Or strShrType = "ASNonRep" Or strShrType = "ASInst" Then
                        strShrType = "A"
                    ElseIf strShrType = "BS" Then
                        strShrType = "B"
                    Else
                        strShrType = "N"
                    End If

                    ' The new ID goes into the master row, the share account, the control row and
                    ' AutoNum. The screen key is rebuilt, so "001|0" from a new screen becomes
                    ' "001|" plus the new ID, and later pending-record calls use the new key.
                    strCusId = strAutonumSeq
                    dsRtn.Tables(0).Rows(0)("CusId") = strCusId.Trim
                    dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("AcctID") = strCusId.Trim
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NewCusID") = strCusId.Trim
                    strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("CusID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum") = strAutonumSeq
                    ' Snapshot taken before the audit stamps below; it is replaced before the
                    ' pending record is written.
                    strScrChangXML = objTDll.FnDSToXML(dsRtn)

                    ' Message P010 names the new customer ID using the caption configured for the
                    ' CusID field.
                    StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strCusId, "")
                    ' FnChkApprv answering "0" is treated as auto-approval: the record is stamped
                    ' approved by "AUTO" and inserted with flag "Y". Any other answer stamps it as
                    ' waiting for approval and inserts it with "N".
                    strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    strtxnflag = "Y"
                    If strLclRet(0) = "0" Then
                        strapprove = "0"
                        dsRtn = dsRtn.Copy

                        ' Auto-approval stamps. FnAssignToDS writes each value to every row of the
                        ' named table, adding the column if needed.
                        FnAssignToDS(dsRtn, "LstApprvdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LstApprvdBy", "AUTO", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "SendToEdit", "N", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Approve", "Y", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Reject", "N", "CUS_tCusMst")
                        'Audit trail information
                        Dim StrGeneral1 As Object
                        ' Dependent grid: parsed, converted to element form and parsed again so
                        ' that its table can be renamed ITEMDET, then stamped and stored back in
                        ' attribute form. An empty grid is left as it is.
                        StrGeneral1 = dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                        If StrGeneral1 <> "" Then
                            DSGeneral = objTDll.FnXMLToDS(StrGeneral1, "")
                            If DSGeneral.Tables.Count > 0 Then
                                If DSGeneral.Tables(0).Rows.Count > 0 Then
                                    StrGeneral1 = objTDll.FnXMLInEltFrmt(DSGeneral)
                                    DSGeneral = objTDll.FnXMLToDS(StrGeneral1, "")
                                    DSGeneral.Tables(0).TableName = "ITEMDET"
                                    For i = 0 To DSGeneral.Tables(0).Rows.Count - 1
                                        FnAssignToDS(DSGeneral, "LstApprvdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DSGeneral, "LstApprvdBy", "AUTO", "ITEMDET")
                                        FnAssignToDS(DSGeneral, "SendToEdit", "N", "ITEMDET")
                                        FnAssignToDS(DSGeneral, "Approve", "Y", "ITEMDET")
                                        FnAssignToDS(DSGeneral, "CrtdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DSGeneral, "CrtdBy", strCrtdBy, "ITEMDET")
                                        FnAssignToDS(DSGeneral, "Reject", "N", "ITEMDET")
                                    Next
                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DSGeneral)
                                End If
                            End If
                        End If
                        Dim StrMemtypes As Object
                        ' The ID grid is parsed without an empty check, so its XML must contain at
                        ' least one table or Tables(0) throws.
                        StrMemtypes = dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                        DSMemBerDml = objTDll.FnXMLToDS(StrMemtypes, "")
                        StrMemtypes = objTDll.FnXMLInEltFrmt(DSMemBerDml)
                        DSMemBerDml = objTDll.FnXMLToDS(StrMemtypes, "")
                        DSMemBerDml.Tables(0).TableName = "ITEMDET"
                        For i = 0 To DSMemBerDml.Tables(0).Rows.Count - 1
                            FnAssignToDS(DSMemBerDml, "LstApprvdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "LstApprvdBy", "AUTO", "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "SendToEdit", "N", "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "Approve", "Y", "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "CrtdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "CrtdBy", strCrtdBy, "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "Reject", "N", "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(DSMemBerDml)
                        'Audit trail information....
                        SelectedItems = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        If SelectedItems <> "" Then
                            FnAssignToDS(dsRtn, "LstApprvdDt", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LstApprvdBy", "AUTO", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "SendToEdit", "N", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Approve", "Y", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Reject", "N", "CUS_tAcctCharges")
                        End If
                        'End Audit trail information

                        strApproveLcl = "Y"
                        ' A result other than "-1" marks the transaction for rollback and also
                        ' skips the address and pending-record steps below.
                        strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApproveLcl, AllowOverride, strOPRTN)

                        If strLclRet(0) <> "-1" Then
                            'Error while inserting
                            StrCommitFld = "0"
                        End If
                    Else
                        'Un-Authorized record
                        FnAssignToDS(dsRtn, "LstApprvdDt", "", "CUS_tCusMst")
                        ' Waiting-for-approval stamps. FnAssignToDS ignores empty values, so the
                        ' blank approver fields leave any existing value in place and a newly
                        ' added column stays null.
                        FnAssignToDS(dsRtn, "LstApprvdBy", "", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "SendToEdit", "Y", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Approve", "N", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Reject", "N", "CUS_tCusMst")
                        'Audit trail information
                        Dim StrGeneral1 As Object
                        StrGeneral1 = dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                        If StrGeneral1 <> "" Then
                            DSGeneral = objTDll.FnXMLToDS(StrGeneral1, "")
                            If DSGeneral.Tables.Count > 0 Then
                                If DSGeneral.Tables(0).Rows.Count > 0 Then
                                    StrGeneral1 = objTDll.FnXMLInEltFrmt(DSGeneral)
                                    DSGeneral = objTDll.FnXMLToDS(StrGeneral1, "")
                                    DSGeneral.Tables(0).TableName = "ITEMDET"
                                    For i = 0 To DSGeneral.Tables(0).Rows.Count - 1
                                        FnAssignToDS(DSGeneral, "LstApprvdDt", "", "ITEMDET")
                                        FnAssignToDS(DSGeneral, "LstApprvdBy", "", "ITEMDET")
                                        FnAssignToDS(DSGeneral, "SendToEdit", "Y", "ITEMDET")
                                        FnAssignToDS(DSGeneral, "Approve", "N", "ITEMDET")
                                        FnAssignToDS(DSGeneral, "CrtdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DSGeneral, "CrtdBy", strCrtdBy, "ITEMDET")
                                        FnAssignToDS(DSGeneral, "Reject", "N", "ITEMDET")
                                    Next

                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DSGeneral)
                                End If
                            End If
                        End If
                        Dim StrMemtypes As Object
                        StrMemtypes = dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                        DSMemBerDml = objTDll.FnXMLToDS(StrMemtypes, "")
                        StrMemtypes = objTDll.FnXMLInEltFrmt(DSMemBerDml)
                        DSMemBerDml = objTDll.FnXMLToDS(StrMemtypes, "")
                        DSMemBerDml.Tables(0).TableName = "ITEMDET"
                        For i = 0 To DSMemBerDml.Tables(0).Rows.Count - 1
                            FnAssignToDS(DSMemBerDml, "LstApprvdDt", "", "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "LstApprvdBy", "", "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "SendToEdit", "Y", "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "Approve", "N", "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "CrtdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "CrtdBy", strCrtdBy, "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "Reject", "N", "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(DSMemBerDml)
                        'Audit trail information....
                        SelectedItems = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        If SelectedItems <> "" Then
                            FnAssignToDS(dsRtn, "LstApprvdDt", "", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LstApprvdBy", "", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "SendToEdit", "Y", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Approve", "N", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Reject", "N", "CUS_tAcctCharges")
                        End If
                        'End Audit trail information

                        strApproveLcl1 = "N"
                        ' The same insert as the auto-approval branch, with approval flag "N".
                        strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApproveLcl1, AllowOverride, strOPRTN)

                        If strLclRet(0) <> "-1" Then
                            'Error while inserting
                            StrCommitFld = "0"
                        End If
                    End If
                    ' Runs only after a successful master insert: addresses are saved, grid
                    ' statuses updated and the pending-approval record written, for both approval
                    ' outcomes.
                    If strLclRet(0) = "-1" Then
                        dsClone = dsRtn.Copy
                        ' The first column of TBLCONTROL is read as the address grid XML; an empty
                        ' value skips the address save.
                        strAddressXml = dsClone.Tables("TBLCONTROL").Rows(0)(0)
                        If strAddressXml <> "" Then
                            dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                            strAddressXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                            ' dsAdd is an instance field, renewed at the start of each save, and
                            ' adding a second table named ITEMDET throws DuplicateNameException.
                            ' Only one address block can therefore run per save; the same holds at
                            ' every other dsAdd.Tables.Add in this class.
                            dsAdd.Tables.Add("ITEMDET")
                            dradd = dsAdd.Tables("ITEMDET").NewRow
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""

                            ' Each address row is copied into the single ITEMDET row of dsAdd,
                            ' stamped by FnAssignAddsToDS and appended as its own XML fragment.
                            ' Columns are added only on the first pass and values are copied by
                            ' position, so every address row must share one column order.
                            For intTotAdd = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For i = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If intTotAdd = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(i).ColumnName)
                                    End If
                                    dsAdd.Tables("ITEMDET").Rows(0)(i) = dsAddRef.Tables(0).Rows(intTotAdd)(i)
                                Next
                                strAddressXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                stradd = FnAssignAddsToDS("CUS", strCusId, "1", strAddressXml, strCrtdDtTime, strCrtdBy, strOPRTN)

                                StrTotalAdd = StrTotalAdd & stradd

                            Next
                            ' Each fragment carries its own NewDataSet wrapper; stripping all of
                            ' them and wrapping once makes one document with a single NewDataSet
                            ' root, so two addresses become two ITEMDET rows under one root.
                            StrTotalAdd = Replace(StrTotalAdd, "<NewDataSet>", "")
                            StrTotalAdd = Replace(StrTotalAdd, "</NewDataSet>", "")
                            StrTotalAdd = "<NewDataSet>" + StrTotalAdd + "</NewDataSet>"
                            ' One call saves every address; this path passes "N", the modify path
                            ' "Y".
                            StrAddRet = objadd.FuncSetToDB(strUnqID, StrTotalAdd, "N", "")
                            If StrAddRet(0) <> "-1" Then
                                'Error while inserting in  Address master
                                StrCommitFld = "0"
                            End If
                            ' The address XML kept on the screen is taken again from the copy, and
                            ' rows marked STATUS "I" are changed to "U", so the stored screen no
                            ' longer lists them as new.
                            StrTotalAdd = dsClone.Tables("TBLCONTROL").Rows(0)(0)
                            If StrTotalAdd <> "" Then
                                dsClone = objTDll.FnXMLToDS(StrTotalAdd, "")
                                dsClone.Tables(0).TableName = "ITEMDET"
                                For intTotAdd = 0 To dsClone.Tables("ITEMDET").Rows.Count - 1
                                    If dsClone.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "I" Then
                                        dsClone.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "U"
                                    End If
                                Next
                                StrTotalAdd = objTDll.FnXMLInAttrFrmt(dsClone)
                            End If
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = StrTotalAdd
                        End If
                            ' Grid statuses are taken from ds, the request as sent, not from the
                            ' stamped copy in dsRtn: rows marked NI become U and the result
                            ' replaces the grid XML in dsRtn. The stamped version has already gone
                            ' to the master insert; the pending record gets this one.
                            intNewID = 0
                            DSGeneral = New DataSet()
                            Dim StrGeneral As Object
                            StrGeneral = ds.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                            If StrGeneral <> "" Then
                                DSGeneral = objTDll.FnXMLToDS(StrGeneral, "")
                                If DSGeneral.Tables.Count > 0 Then
                                    If DSGeneral.Tables(0).Rows.Count > 0 Then
                                        For InitialCnt = 0 To DSGeneral.Tables("ITEMDET").Rows.Count - 1
                                            If DSGeneral.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "NI" Then
                                                DSGeneral.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "U"
                                            End If
                                        Next

                                        dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DSGeneral)
                                    End If
                                End If
                            End If

                            intNewID = 0
                            DSMemBerDml = New DataSet()
                            Dim StrMembtyp As Object
                            ' The ID grid from ds is parsed without an empty check and must
                            ' contain an ITEMDET table, or the Tables("ITEMDET") access throws.
                            StrMembtyp = ds.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                            DSMemBerDml = objTDll.FnXMLToDS(StrMembtyp, "")
                            For InitialCnt = 0 To DSMemBerDml.Tables("ITEMDET").Rows.Count - 1
                                If DSMemBerDml.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "NI" Then
                                    DSMemBerDml.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "U"
                                End If
                            Next

                            dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(DSMemBerDml)
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            ' Writes the pending-approval record under the screen key with the
                            ' fresh snapshot; this happens for an auto-approved record as well.
                            StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)

                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                    End If
                    ' A save that began from a draft deletes that draft in the same transaction,
                    ' so both roll back together.
                    If strOPRTN = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                        If StrRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If
                    ' Appends control-state rows to dsRtn's existing TBLOMTASK using the editable
                    ' individual layout.
                    Call Fntask(dsRtn)
                    ' P020 reports an auto-approved save, P006 one waiting for approval; an error
                    ' flag gives E001 and status "0".
                    If StrCommitFld = "-1" Then
                        If strapprove = "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"

                    End If
                    If StrCommitFld = "-1" Then
                        ' For an auto-approved save, FnInsertUnAuth is called once more with the
                        ' same key and snapshot. The transaction commits only if that call returns
                        ' "-1", otherwise it rolls back.
                        strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If strAppRet(0) = "0" Then
                            Dim strRetAp(2) As String
                            strRetAp = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)
                            If strRetAp(0) <> "-1" Then
                                objtxn.FuncRollbackTransaction(strUnqID)

                            Else
                                objtxn.FuncCommitTransaction(strUnqID)
                            End If
                        Else
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                        ' Marks the transaction closed so the Finally block does not roll it back
                        ' a second time.
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                ElseIf strOPRTN = "MC" Then
                    ' Modify path. It validates like the create path, then either updates the
                    ' master directly or routes the change through the pending-approval record,
                    ' depending on FnChkApprv.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' The duplicate check runs only when the stored checksum no longer matches one
                    ' rebuilt from the current name, DOB and gender. A changed last name, say
                    ' "ABCDEF" to "ABCXYZ", turns "ABEF..." into "ABYZ..." and triggers it.
                    If dsRtn.Tables("Cus_tCusMst").Rows(0)("CheckSum") <> Left(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName"), 2) + Right(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName"), 2) + Replace(dsRtn.Tables("Cus_tCusMst").Rows(0)("DOB"), "-", "") + Left(dsRtn.Tables("Cus_tCusMst").Rows(0)("Gender"), 1) Then
                        strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        StrRet = objBL.FnChkSum(strUnqID, strXml, strCusId, AllowOverride)
                        If StrRet(0) = "0" Then
                            If AllowOverride = True Then
                                DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                                If DsSel.Tables.Count > 0 Then
                                    strchecksum = DsSel.Tables(0).Rows(0)("CheckSum")
                                    intNewIncr = DsSel.Tables(0).Rows(0)("SNo") + 1
                                    dsRtn.Tables(0).Rows(0)("SNo") = intNewIncr
                                End If
                            Else
                                Return StrRet
                            End If
                        End If
                    End If
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then
                        Return strLclRet
                    End If
                    ' The approval rule is read before the transaction begins: "0" updates the
                    ' master directly, anything else goes through the pending-approval record.
                    strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    If strAppRet(0) = "0" Then

                        ' The direct update passes "Y" and "N" as its two approval flags to
                        ' FuncCUS_sUPDCusMst.
                        strApproveLcl = "Y"
                        strApproveLcl1 = "N"
                        FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tCusMst")

                        SelectedItems = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        If SelectedItems <> "" Then
                            ' Charge rows get LSTMODBY "Auto"; the empty LSTMODDT leaves any
                            ' existing value, because FnAssignToDS skips empty values.
                            FnAssignToDS(dsRtn, "LSTMODDT", "", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LSTMODBY", "Auto", "CUS_tAcctCharges")
                        End If
                        'Audit trail information....

                        Dim StrMemtypes As Object
                        ' Modification stamps on the ID grid, which again must parse to at least
                        ' one table.
                        StrMemtypes = dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                        DSMemBerDml = objTDll.FnXMLToDS(StrMemtypes, "")
                        StrMemtypes = objTDll.FnXMLInEltFrmt(DSMemBerDml)
                        DSMemBerDml = objTDll.FnXMLToDS(StrMemtypes, "")
                        DSMemBerDml.Tables(0).TableName = "ITEMDET"
                        For i = 0 To DSMemBerDml.Tables(0).Rows.Count - 1
                            FnAssignToDS(DSMemBerDml, "LSTMODDT", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(DSMemBerDml, "LSTMODBY", strCrtdBy, "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(DSMemBerDml)
                        'Audit trail information
                        Dim StrGeneral1 As Object
                        StrGeneral1 = dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                        If StrGeneral1 <> "" Then
                            DSGeneral = objTDll.FnXMLToDS(StrGeneral1, "")
                            If DSGeneral.Tables.Count > 0 Then
                                If DSGeneral.Tables(0).Rows.Count > 0 Then
                                    StrGeneral1 = objTDll.FnXMLInEltFrmt(DSGeneral)
                                    DSGeneral = objTDll.FnXMLToDS(StrGeneral1, "")
                                    DSGeneral.Tables(0).TableName = "ITEMDET"
                                    For i = 0 To DSGeneral.Tables(0).Rows.Count - 1
                                        FnAssignToDS(DSGeneral, "LSTMODDT", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DSGeneral, "LSTMODBY", strCrtdBy, "ITEMDET")
                                    Next
                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DSGeneral)
                                End If
                            End If
                        End If
                        ' A failed update marks the transaction for rollback, but the address save
                        ' below still runs; its messages accumulate.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strApproveLcl, strApproveLcl1, strOPRTN, "")
                        If strLclRet(0) <> "-1" Then
                            'Error while inserting
                            StrCommitFld = "0"
                        End If
                        dsClone = dsRtn.Copy
                        ' As in the create path, an empty address grid XML skips the address save.
                        strAddressXml = dsClone.Tables("TBLCONTROL").Rows(0)(0)
                        If strAddressXml <> "" Then
                        dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                        strAddressXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                        dsAdd.Tables.Add("ITEMDET")
                        dradd = dsAdd.Tables("ITEMDET").NewRow
                        dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                        stradd = ""
                        strlvl = "CUS"
                        ' ID and PURPOSE columns are added when missing, and for every address
                        ' they are set to the customer ID and "CUS" instead of the copied values.
                        If Not dsAddRef.Tables(0).Columns.Contains("ID") Then
                            dsAddRef.Tables(0).Columns.Add("ID")
                        End If
                        If Not dsAddRef.Tables(0).Columns.Contains("PURPOSE") Then
                            dsAddRef.Tables(0).Columns.Add("PURPOSE")
                        End If
                        For intTotAdd = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            ' dsAdd keeps one row. Each address overwrites it by column position
                            ' before it is stamped as a modification (MC) and appended as a
                            ' fragment.
                            For i = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If intTotAdd = 0 Then
                                    dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(i).ColumnName)
                                End If
                                If dsAddRef.Tables(0).Columns(i).ColumnName = "ID" Then
                                    dsAdd.Tables("ITEMDET").Rows(0)(i) = strCusId
                                ElseIf dsAddRef.Tables(0).Columns(i).ColumnName = "PURPOSE" Then
                                    dsAdd.Tables("ITEMDET").Rows(0)(i) = strlvl
                                Else
                                    dsAdd.Tables("ITEMDET").Rows(0)(i) = dsAddRef.Tables(0).Rows(intTotAdd)(i)
                                End If
                            Next
                            strAddressXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                            stradd = FnAssignAddsToDS("CUS", strCusId, "1", strAddressXml, strCrtdDtTime, strCrtdBy, strOPRTN)
                            StrTotalAdd = StrTotalAdd & stradd
                        Next

                        StrTotalAdd = Replace(StrTotalAdd, "<NewDataSet>", "")
                        StrTotalAdd = Replace(StrTotalAdd, "</NewDataSet>", "")
                        StrTotalAdd = "<NewDataSet>" + StrTotalAdd + "</NewDataSet>"
                        ' Address save in modify mode ("Y").
                        StrAddRet = objadd.FuncSetToDB(strUnqID, StrTotalAdd, "Y", "")
                        If StrAddRet(0) <> "-1" Then
                            'Error while inserting in  Address master
                            StrCommitFld = "0"
                        End If
                        End If

                    Else
                        '*****Insert into UnAuth XML
                        StrUnRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                        FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tCusMst")
                        ' Unlike the direct branch, charge rows here receive the real user and
                        ' time.
                        SelectedItems = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        If SelectedItems <> "" Then
                            FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tAcctCharges")
                        End If
                        ' FnFetchFrmUnAuth answering "0" is handled as no pending copy, so a new
                        ' pending record is inserted; any other answer updates the existing one.
                        If StrUnRet(0) = "0" Then
                            strApproveLcl = "Y"
                            strApproveLcl1 = "N"

                            ' The master is written through the insert call with approval flag "N"
                            ' in both pending branches.
                            strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApproveLcl1, AllowOverride, strOPRTN)

                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            intNewID = 0
                            DSGeneral = New DataSet()
                            Dim StrGeneral As String
                            StrGeneral = ds.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                            If StrGeneral <> "" Then
                                DSGeneral = objTDll.FnXMLToDS(StrGeneral, "")
                                If DSGeneral.Tables.Count > 0 Then
                                    If DSGeneral.Tables(0).Rows.Count > 0 Then
                                        For InitialCnt = 0 To DSGeneral.Tables("ITEMDET").Rows.Count - 1
                                            If DSGeneral.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "NI" Then
                                                DSGeneral.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "U"
                                            End If
                                        Next

                                        dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DSGeneral)
                                    End If
                                End If
                            End If

                            intNewID = 0
                            DSMemBerDml = New DataSet()
                            Dim StrMembtype As String
                            StrMembtype = ds.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                            DSMemBerDml = objTDll.FnXMLToDS(StrMembtype, "")
                            For InitialCnt = 0 To DSMemBerDml.Tables("ITEMDET").Rows.Count - 1
                                If DSMemBerDml.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "NI" Then
                                    DSMemBerDml.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "U"
                                End If
                            Next
                            dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(DSMemBerDml)
                            dsClone = dsRtn.Copy

                            ' Address XML is read by column name here, converted to element form,
                            ' and processed only when that result is not empty.
                            strAddressXml = dsClone.Tables("TBLCONTROL").Rows(0)("Address")
                            dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                            strScrChangXML = objTDll.FnXMLInEltFrmt(dsAddRef)
                            If strScrChangXML <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strScrChangXML, "")
                                dsAddRef.Tables(0).TableName = "ITEMDET"
                                dsAdd.Tables.Add("ITEMDET")
                                strAddressXml = ""
                                ' Only address rows with STATUS "I" are copied; the ITEMDET row is
                                ' created on the first one and then reused. They are stamped with
                                ' the create tag "NC", so FnAssignAddsToDS also sets approval,
                                ' PURPOSE, ID and SUBID.
                                For intTotAdd = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For i = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intTotAdd = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(i).ColumnName)
                                        End If
                                        If dsAddRef.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "I" Then
                                            If dsAdd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsAdd.Tables("ITEMDET").Rows(0)(i) = dsAddRef.Tables(0).Rows(intTotAdd)(i)
                                        End If
                                    Next
                                    If dsAdd.Tables("ITEMDET").Rows.Count > 0 Then
                                        strScrChangXML = objTDll.FnXMLInAttrFrmt(dsAdd)
                                        stradd = FnAssignAddsToDS("CUS", strCusId, "1", strScrChangXML, strCrtdDtTime, strCrtdBy, "NC")
                                        strAddressXml = strAddressXml & stradd
                                    End If
                                Next
                                strAddressXml = Replace(strAddressXml, "<NewDataSet>", "")
                                strAddressXml = Replace(strAddressXml, "</NewDataSet>", "")
                                strAddressXml = "<NewDataSet>" + strAddressXml + "</NewDataSet>"
                                StrAddRet = objadd.FuncSetToDB(strUnqID, strAddressXml, "N", "")
                                ' After the address save, "I" rows become "U" in the address XML
                                ' kept on the screen.
                                For intTotAdd = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddRef.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "I" Then
                                        dsAddRef.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "U"
                                    End If
                                Next
                                strAddressXml = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = strAddressXml
                                If StrAddRet(0) <> "-1" Then
                                    'Error while inserting in  Address master
                                    StrCommitFld = "0"
                                End If
                            End If
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            ' Inserts the new pending record under the screen key with the
                            ' snapshot just taken.
                            StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)


                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                        Else
                            ' Existing pending record: the same master insert and address
                            ' handling, then FnUpdateUnAuth replaces the stored copy.
                            strApproveLcl1 = "N"
                            strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApproveLcl1, AllowOverride, strOPRTN)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            'ADDRESS
                            dsClone = dsRtn.Copy
                            strAddressXml = dsClone.Tables("TBLCONTROL").Rows(0)("Address")
                            dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                            strScrChangXML = objTDll.FnXMLInEltFrmt(dsAddRef)
                            If strScrChangXML <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strScrChangXML, "")
                                dsAddRef.Tables(0).TableName = "ITEMDET"
                                dsAdd.Tables.Add("ITEMDET")
                                strAddressXml = ""
                                For intTotAdd = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For i = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intTotAdd = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(i).ColumnName)
                                        End If
                                        If dsAddRef.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "I" Then

                                            If dsAdd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsAdd.Tables("ITEMDET").Rows(0)(i) = dsAddRef.Tables(0).Rows(intTotAdd)(i)
                                        End If
                                    Next
                                    If dsAdd.Tables("ITEMDET").Rows.Count > 0 Then
                                        strScrChangXML = objTDll.FnXMLInAttrFrmt(dsAdd)
                                        stradd = FnAssignAddsToDS("CUS", strCusId, "1", strScrChangXML, strCrtdDtTime, strCrtdBy, "NC")
                                        strAddressXml = strAddressXml & stradd
                                    End If
                                Next
                                strAddressXml = Replace(strAddressXml, "<NewDataSet>", "")
                                strAddressXml = Replace(strAddressXml, "</NewDataSet>", "")
                                strAddressXml = "<NewDataSet>" + strAddressXml + "</NewDataSet>"
                                StrAddRet = objadd.FuncSetToDB(strUnqID, strAddressXml, "N", "")
                                If StrAddRet(0) <> "-1" Then
                                    'Error while inserting in  Address master
                                    StrCommitFld = "0"
                                End If
                                For intTotAdd = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddRef.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "I" Then
                                        dsAddRef.Tables("ITEMDET").Rows(intTotAdd)("STATUS") = "U"
                                    End If
                                Next
                                strAddressXml = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = strAddressXml

                                ' In this branch the grid status updates and FnUpdateUnAuth sit
                                ' inside the address block, so they run only when the address XML
                                ' is not empty.
                                intNewID = 0
                                DSGeneral = New DataSet()
                                Dim StrGeneral As String
                                StrGeneral = ds.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                                If StrGeneral <> "" Then
                                    DSGeneral = objTDll.FnXMLToDS(StrGeneral, "")
                                    If DSGeneral.Tables.Count > 0 Then
                                        If DSGeneral.Tables(0).Rows.Count > 0 Then
                                            For InitialCnt = 0 To DSGeneral.Tables("ITEMDET").Rows.Count - 1
                                                If DSGeneral.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "NI" Then
                                                    DSGeneral.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "U"
                                                End If
                                            Next

                                            dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DSGeneral)
                                        End If
                                    End If
                                End If

                                intNewID = 0
                                DSMemBerDml = New DataSet()
                                Dim StrMembtype As String
                                StrMembtype = ds.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                                DSMemBerDml = objTDll.FnXMLToDS(StrMembtype, "")
                                For InitialCnt = 0 To DSMemBerDml.Tables("ITEMDET").Rows.Count - 1
                                    If DSMemBerDml.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "NI" Then
                                        DSMemBerDml.Tables("ITEMDET").Rows(InitialCnt)("GrdRecStatus") = "U"
                                    End If
                                Next
                                dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(DSMemBerDml)
                                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                                If StrRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If

                    End If

                    If StrCommitFld = "-1" Then
                        ' P001 reports a successful modification; a failed step gives E001 and
                        ' status "0".
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                    If StrCommitFld = "-1" Then
                        ' When the approval rule answered "0", FnUpdateUnAuth is called with a
                        ' fresh snapshot and its result chooses between commit and rollback.
                        strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If strAppRet(0) = "0" Then
                            Dim strRetAp(2) As String
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            strRetAp = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                            If strRetAp(0) <> "-1" Then
                                objtxn.FuncRollbackTransaction(strUnqID)

                            Else
                                objtxn.FuncCommitTransaction(strUnqID)
                            End If
                        Else
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                End If
                ' Draft save stores the whole dsRtn under the screen key with no checksum or key
                ' validation.
                If strOPRTN = "NF" Then 'Save Draft
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(dsRtn)
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then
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
                ElseIf strOPRTN = "GF" Then ' Update Draft
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(ds)
                    strLclRet = objdraft.FnUpdateDraft(strUnqID, strPKID, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then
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
                ElseIf strOPRTN = "A" Then 'Approve
                    ' Approval reads the PK again and asks FnApprove to release the pending
                    ' record.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    ' Result "1" carries XML whose first row holds the stored screen XML in column
                    ' 0 and audit values in the other columns. Each of those is copied by name
                    ' into the master table of the restored screen, so a three-column result
                    ' stamps two columns.
                    If strAppRet(0) = "1" Then
                        Dim dsCur As New DataSet
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                        dsCur = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        dsnew = dsCur.Copy
                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "CUS_tCusMst")
                        Next
                        'Audit trail information
                        Dim StrGeneralApp As Object
                        ' The same audit columns go onto every dependent-grid row, and below onto
                        ' the ID grid rows, when those grids are not empty.
                        StrGeneralApp = dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                        If StrGeneralApp <> "" Then
                            DSGeneral = objTDll.FnXMLToDS(StrGeneralApp, "")
                            If DSGeneral.Tables.Count > 0 Then
                                If DSGeneral.Tables(0).Rows.Count > 0 Then
                                    StrGeneralApp = objTDll.FnXMLInEltFrmt(DSGeneral)
                                    DSGeneral = objTDll.FnXMLToDS(StrGeneralApp, "")
                                    DSGeneral.Tables(0).TableName = "ITEMDET"
                                    For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDSApp(DSGeneral, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "ITEMDET")
                                    Next
                                    dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DSGeneral)

                                End If
                            End If
                        End If
                        Dim StrMembtype As Object
                        ' The ID grid is processed here only when its XML is not empty.
                        StrMembtype = dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                        'Audit trail information....
                        If StrMembtype <> "" Then
                            DSMemBerDml = objTDll.FnXMLToDS(StrMembtype, "")
                            StrMembtype = objTDll.FnXMLInEltFrmt(DSMemBerDml)
                            DSMemBerDml = objTDll.FnXMLToDS(StrMembtype, "")
                            DSMemBerDml.Tables(0).TableName = "ITEMDET"
                            For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(DSMemBerDml, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "ITEMDET")
                            Next
                            dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(DSMemBerDml)
                        End If
                        'Audit trail information....
                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strApproveLcl = "N"
                        strApproveLcl1 = "Y"
                        Dim strTempCusID As String
                        ' Customer ID and AutoNum are read from the request, while the update
                        ' below sends the restored screen in dsnew.
                        strCusId = dsRtn.Tables(0).Rows(0)("CusId")
                        strAutonumSeq = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                        dsO = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")), "")
                        strConstype = dsO.Tables(0).Rows(0)("ConstType")
                        ' Here only ASREP and ASINST are compared case-insensitively and give "A";
                        ' BS gives "B", and anything else, ASNonRep included, gives "N".
                        strShrType = dsnew.Tables("TBLCONTROL").Rows(0)("ShrType")
                        If UCase(strShrType) = "ASREP" Or UCase(strShrType) = "ASINST" Then
                            strShrType = "A"
                        ElseIf strShrType = "BS" Then
                            strShrType = "B"
                        Else
                            strShrType = "N"
                        End If
                        strTempCusID = strCusId
                        If strCusId.Trim <> strTempCusID.Trim Then
                            dsnew.Tables("TBLCONTROL").Rows(0)("NewCusID") = strTempCusID.Trim
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strTempCusID, "")
                        End If

                        '*****Call Regular Saving Transaction******
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        ' Charge approval stamps are added only when charges are selected.
                        If SelectedItems <> "" Then
                            FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If

                        ' Master update with flags "N" and "Y" and the caption XML, followed by
                        ' the child-approval check, which can turn a success into "0" and append
                        ' its errors.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strApproveLcl, strApproveLcl1, strOPRTN, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' On failure, the validation messages become the response, the transaction
                        ' is rolled back here and the method returns at once.
                        If StrCommitFld = "0" Then
                            'Server side validation error condition
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        End If
                        If strLclRet(0) = "-1" Then
                            ' A successful approval removes the pending record under the screen
                            ' key.
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        If strLclRet(0) = "-1" Then
                            dsClone = dsnew.Copy
                            ' Addresses come from the first TBLCONTROL column of the restored
                            ' screen; an empty value skips them.
                            strAddressXml = dsClone.Tables("TBLCONTROL").Rows(0)(0)
                            If strAddressXml <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                                strAddressXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(strAddressXml, "")
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For intTotAdd = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For i = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intTotAdd = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(i).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0)(i) = dsAddRef.Tables(0).Rows(intTotAdd)(i)
                                    Next
                                    If intTotAdd = 0 Then
                                        ' The FnApprove audit columns are added to the ITEMDET row
                                        ' on the first address only. The row is reused and copied
                                        ' columns are written by position, so later addresses keep
                                        ' those audit values.
                                        For i = 1 To dssupd.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(i).ToString, dssupd.Tables(0).Rows(0)(i), "ITEMDET")
                                        Next
                                    End If
                                    strAddressXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    stradd = FnAssignAddsToDS("CUS", strCusId, "1", strAddressXml, strCrtdDtTime, strCrtdBy, strOPRTN)

                                    StrTotalAdd = StrTotalAdd & stradd

                                Next
                                StrTotalAdd = Replace(StrTotalAdd, "<NewDataSet>", "")
                                StrTotalAdd = Replace(StrTotalAdd, "</NewDataSet>", "")
                                StrTotalAdd = "<NewDataSet>" + StrTotalAdd + "</NewDataSet>"
                                ' Address save with "Y" and "A".
                                StrAddRet = objadd.FuncSetToDB(strUnqID, StrTotalAdd, "Y", "A")
                                If StrAddRet(0) <> "-1" Then
                                    'Error while inserting in  Address master
                                    StrCommitFld = "0"
                                End If
                            End If

                        End If
                        If StrCommitFld = "-1" Then
                            ' P003 for a committed approval, E001 when any step failed.
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If

                    ElseIf strAppRet(0) = "2" Then
                        ' "2" gives P014 without changing the commit flag; "3" (P007) and "5"
                        ' (P008) force a rollback.
                        strMsgID = "P014"
                    ElseIf strAppRet(0) = "3" Then
                        strMsgID = "P007"
                        'Synchronization Error
                        StrCommitFld = "0"
                    ElseIf strAppRet(0) = "4" Then
                        ' Code "4": child approval is checked against the request. When it passes,
                        ' the pending record is deleted and V040 reported.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "0" Then
                            'Server side validation error condition
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            StrRet(0) = "0"
                            StrCommitFld = "0"
                        End If
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            strMsgID = "V040"
                        End If
                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        'Dependency exists
                        StrCommitFld = "0"
                    End If
                    ' strMsgID is a field not cleared at the start of the call; an approval code
                    ' that sets none reuses the previous value, or appends nothing if that is
                    ' empty.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    End If

                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "-1"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                    End If

                ElseIf strOPRTN = "R" Then 'Reject
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                    strtxnflag = "Y"
                    ' Reject: FnReject answering "-1" lets the master update with flags "R" and
                    ' "N". Any other code is returned in element 0 and the transaction rolls back.
                    strAppRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If strAppRet(0) = "-1" Then

                        strApproveLcl = "R"
                        strApproveLcl1 = "N"


                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strApproveLcl, strApproveLcl1, strOPRTN, "")
                        If strLclRet(0) <> "-1" Then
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
                        StrRet(0) = strAppRet(0)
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
                ' Every tag, including an unrecognised one, ends by serializing dsRtn with the
                ' accumulated messages; in the approve path this is the request screen, not the
                ' restored dsnew.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch Ex As Exception
                Throw
            Finally
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)

            End Try
        End Function

        ''' <summary>
        ''' Calls FnCusChkBOChildApproval with the branch, product and account from the given
        ''' DataSet and the session business date. It reports through the caller's ByRef array: any
        ''' returned error row sets element 0 to "0" and element 1 to the message XML. The
        ''' function's own return value is never set, and it overwrites the StrBrId and strPrdId
        ''' fields.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try
                Dim ds1 As DataSet
                Dim Intout As Integer
                Dim Int As Integer
                Dim strbusinessdate As String
                Dim stracctid As String
                Dim StrRet(2) As String
                Dim strGrd As String
                strbusinessdate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                stracctid = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")
                StrRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, stracctid, strbusinessdate)
                ' A message already carried by a failed result is kept, so the new errors are
                ' appended after it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                ds1 = New DataSet()
                ' A "0" answer returns rows of ERRORNO and VALUE; each becomes an ERROR message
                ' whose resource text has VALUE filled in. Any other answer leaves the caller's
                ' array unchanged.
                If StrRet(0) = "0" Then
                    ds1 = objTDll.FnXMLToDS(StrRet(1), "")
                    Intout = ds1.Tables(0).Rows.Count - 1
                    For Int = 0 To Intout
                        strLclRet(0) = StrRet(0)
                        strerrmsg1 = objTDll.FNReadResource(ds1.Tables(0).Rows(Int)("ERRORNO"), strlang, "MSG")
                        strGrd = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(ds1.Tables(0).Rows(Int)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, ds1.Tables(0).Rows(Int)("ERRORNO"), "ERROR", strGrd, "")
                        strLclRet(1) = strerrmsg
                    Next
                End If
            Catch Ex As Exception
                Throw
            Finally

            End Try
        End Function

#End Region

#Region "Function call on loading the screen"
        ''' <summary>
        ''' Loads the screen for the operation tag: M modify, N new, G draft, U pending record, H
        ''' history entry, V view. Element 0 is "-1" when a record was loaded. M returns early with
        ''' "1" on a key or existence failure, and N and V return key validation failures as "0".
        ''' Every path that reaches the end sets evTaskName to ChkLstBoxLoad and serializes dsRtn.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsAddRef As DataSet
                Dim dsRec As DataSet
                Dim ObjtblIncome As DataTable
                Dim ObjtblCharges As DataTable
                Dim ObjtblDepndent As DataTable
                Dim strConstType As String
                Dim ObjtblIdMemtype As DataTable

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
                strCusId = dsRtn.Tables(0).Rows(0)("CusID")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("CusID")
                strTblName = dsRtn.Tables(0).TableName
                dsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                dsRtn.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
                StrDispFld = dsRtn.Tables("CUS_tCusMst").Rows(0)("MemLName")
                ' The share account currency defaults to the branch currency from the session.
                dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("AcctCyID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strOPRTN = "M" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' In modify mode a key validation or existence failure returns "1" with the
                    ' check's messages; the result is written into the shared strLclRet field.
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                    If Ret(0) = "0" Then
                        strLclRet(1) = Ret(1)
                        strLclRet(0) = "1"
                        Return strLclRet
                    End If
                    If Ret(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(1) = strLclRet(1)
                            strLclRet(0) = "1"
                            Return strLclRet
                        End If

                        If strLclRet(0) = "-1" Then

                            Dim strRetLocal(2) As String
                            Dim objDsFetchLcl As New DataSet
                            ' FnFetchFrmUnAuth answering "6" only adds message P010. Any other
                            ' code except "0" means a pending copy exists and the screen is
                            ' rebuilt from it; "0" loads the approved record from the master
                            ' tables.
                            strRetLocal = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strRetLocal(0) = "6" Then
                                'Dependency Error or some Internal db Error
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")
                            ElseIf strRetLocal(0) <> "0" Then
                                dsreturn = objTDll.FnXMLToDS(strRetLocal(1), "")
                                'Get the LstMod information if the record is non Approve
                                dsRtn = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")
                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, _
                                        StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                Dim objReceDS(2) As DataSet
                                objReceDS(0) = New DataSet()
                                ' Modification status, user, date and account status from the
                                ' master row are pushed into the environment collection for the
                                ' screen header.
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                If StrRetLcl(0) = "-1" Then
                                    objReceDS(0) = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", objReceDS(0).Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", objReceDS(0).Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", objReceDS(0).Tables(0).Rows(0)("LstModDt"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecAcctStatus", objReceDS(0).Tables(0).Rows(0)("AcctStat"))

                                End If

                                StrRet(0) = "-1"

                                ' FntaskMember rebuilds TBLOMTASK and Fntask then appends to it,
                                ' so this order must be kept.
                                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                    Call FntaskMember(dsRtn, "Mem")
                                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                    Call FntaskMember(dsRtn, "NonMem")
                                End If
                                Call Fntask(dsRtn)


                            Else
                                ' Approved record: each returned table with rows replaces the
                                ' same-named table in dsRtn. The dependent and submitted-ID tables
                                ' are turned into ITEMDET grid XML.
                                DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelCusDetl(strUnqID, StrBrId, strCusId), "")
                                If DsSel.Tables.Contains("CUS_tCusMst") Then
                                    If DsSel.Tables("CUS_tCusMst").Rows.Count > 0 Then
                                        ObjtblIncome = DsSel.Tables(0).Copy
                                        dsRtn.Tables.Remove("CUS_tCusMst")
                                        dsRtn.Tables.Add(ObjtblIncome)
                                        If DsSel.Tables.Contains("CUS_tShrAcctMst") Then
                                            If DsSel.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                                                ObjtblIncome = DsSel.Tables("CUS_tShrAcctMst").Copy
                                                dsRtn.Tables.Remove("CUS_tShrAcctMst")
                                                dsRtn.Tables.Add(ObjtblIncome)
                                                dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = DsSel.Tables("TBLCONTROL").Rows(0)("ShrType")
                                            End If
                                        End If
                                        If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                                            ObjtblDepndent = DsSel.Tables("CUS_tDependentDetl").Copy
                                            ' dsnew is an instance field, renewed here so that
                                            ' Tables(0) is the dependent table just added. The
                                            ' rename to ITEMDET matches the table name every grid
                                            ' in this class uses.
                                            dsnew = New DataSet
                                            dsnew.Tables.Add(ObjtblDepndent)
                                            dsnew.Tables(0).TableName = "ITEMDET"
                                            dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew)
                                        End If


                                        ' An absent ID table leaves dss empty, so the grid XML is
                                        ' built from an empty DataSet.
                                        dss = New DataSet
                                        dss = New DataSet
                                        If DsSel.Tables.Contains("CUS_tMemSubmittedId") Then
                                            ObjtblIdMemtype = DsSel.Tables("CUS_tMemSubmittedId").Copy
                                            dss.Tables.Add(ObjtblIdMemtype)
                                            dss.Tables(0).TableName = "ITEMDET"
                                        End If
                                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = DsSel.Tables("TBLCONTROL").Rows(0)("Constype")
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum") = DsSel.Tables("TBLCONTROL").Rows(0)("Autonum")
                                        'Address Table - Start
                                        Dim strAdd(2) As String
                                        dsAddRef = New DataSet()
                                        ' The address grid comes from the address master; it is
                                        ' left unchanged when the call does not return "-1".
                                        strAdd = objadd.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                                        If strAdd(0) = "-1" Then
                                            dsAddRef = New DataSet()
                                            dsAddRef = objTDll.FnXMLToDS(strAdd(1), "")
                                            dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                        End If
                                        'Address Table - End
                                        If DsSel.Tables.Contains("CUS_tAcctCharges") Then
                                            If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                                ObjtblCharges = DsSel.Tables("CUS_tAcctCharges").Copy
                                                dsRtn.Tables.Remove("CUS_tAcctCharges")
                                                dsRtn.Tables.Add(ObjtblCharges)
                                            End If
                                        End If
                                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, _
                                        StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                        Dim objReceDS(2) As DataSet
                                        objReceDS(0) = New DataSet()
                                        StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                        If StrRetLcl(0) = "-1" Then
                                            objReceDS(0) = objTDll.FnXMLToDS(StrRetLcl(1), "")

                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", objReceDS(0).Tables(0).Rows(0)("SendToEdit"))
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", objReceDS(0).Tables(0).Rows(0)("LstModBy"))
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", objReceDS(0).Tables(0).Rows(0)("LstModDt"))

                                        End If

                                        StrRet(0) = "-1"

                                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                            ' With "AM", Fntask appends a second TXTPrdID row
                                            ' marked read-only after the editable one FntaskMember
                                            ' wrote for a member.
                                            Call FntaskMember(dsRtn, "Mem", "AM")
                                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                            Call FntaskMember(dsRtn, "NonMem")
                                        End If
                                        Call Fntask(dsRtn, "AM")
                                    End If
                                Else
                                    ' A result without a master table gives status "0" and message
                                    ' V017.
                                    StrRet(0) = "0"
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                End If
                            End If

                        End If
                        ' Descriptions: BrName and CustomerName from the lookup are renamed DBrId
                        ' and DCusId and copied into the master row, with those columns added when
                        ' absent.
                        RetDesc = objdal.FnGetDescFld(strUnqID, StrBrId, strCusId)
                        If RetDesc(0) = "-1" Then
                            dsDesc = objTDll.FnXMLToDS(RetDesc(1), "")
                            dsDesc.Tables(0).TableName = "CUS_tCusMst"
                            dsDesc.Tables("CUS_tCusMst").Columns("BrName").ColumnName = "DBrId"
                            dsDesc.Tables("CUS_tCusMst").Columns("CustomerName").ColumnName = "DCusId"
                            If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                                dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                            End If
                            If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DCusId") Then
                                dsRtn.Tables("CUS_tCusMst").Columns.Add("DCusId")
                            End If
                            dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tCusMst").Rows(0)("DBrId")
                            dsRtn.Tables("CUS_tCusMst").Rows(0)("DCusId") = dsDesc.Tables("CUS_tCusMst").Rows(0)("DCusId")
                        End If
                    End If


                ElseIf strOPRTN = "N" Then
                    'New Case for new record in data view mode
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    ' New record: key validation only, then a preview customer number.
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If Ret(0) = "0" Then
                        StrRet(0) = "0"
                        StrRet(1) = Ret(1)
                        Return StrRet
                    End If
                    If Ret(0) = "-1" Then
                        ' Shows the next "Cus" sequence value without reserving it and sets CusID
                        ' to "0" until the save assigns the real ID.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum") = FnGetAutoNum(strUnqID, "Cus", "")
                        dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID") = "0"

                    End If
                    RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                    If RetDesc(0) = "-1" Then
                        dsDesc = objTDll.FnXMLToDS(RetDesc(1), "")
                        dsDesc.Tables(0).TableName = "CUS_tCusMst"
                        dsDesc.Tables("CUS_tCusMst").Columns("BrName").ColumnName = "DBrId"
                        If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                            dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                        End If
                        dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tCusMst").Rows(0)("DBrId")
                    End If
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "G" Then
                    'Retrieve the selected Draft record
                    strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                    ' The draft holds the screen XML in its first cell. With no draft row the
                    ' request screen is returned and element 0 keeps its previous value.
                    dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")
                    'If no Draft record fetched then keep new screen
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                        dsRtn = dsdraft.Copy
                        dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        ' ConstypeHdn "Individual" selects the individual layout ("I"); any other
                        ' value selects "O".
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If
                        Call Fntask(dsRtn, strOPRTN, strConstType)
                        StrRet(0) = "-1"
                    End If
                ElseIf strOPRTN = "U" Then
                    'Getting data of respective unauth rec id from UNAUTH table
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    ' The pending record opens read-only: mode "U" makes both layout routines use
                    ' their read-only rows. The stored screen is in the first cell of the first
                    ' row, and strCusId still comes from the request for the status lookup.
                    dss = objTDll.FnXMLToDS(strLclRet(1), "")
                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                        strConstType = "I"
                    Else
                        strConstType = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem", strOPRTN)
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If
                    Call Fntask(dsRtn, strOPRTN, strConstType)
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, _
                                        StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    dsRec = New DataSet()
                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                    If StrRetLcl(0) = "-1" Then
                        dsRec = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", dsRec.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", dsRec.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", dsRec.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrRet(0) = "-1"
                ElseIf strOPRTN = "H" Then
                    ' History fetch returns a DataSet directly. It is used only when its first
                    ' table is the master table; otherwise nothing is loaded and element 0 keeps
                    ' its previous value.
                    DsSel = objdal.FuncSAM_sSelCust_H(strUnqID, strPKID)
                    'Check whether DsSel is Unauthorised Record
                    If DsSel.Tables(0).TableName = "CUS_tCusMst" Then
                        Dim dsAddRef1 As New DataSet
                        Dim dsO As New DataSet
                        ObjtblIncome = DsSel.Tables(0).Copy
                        dsRtn.Tables.Remove("CUS_tCusMst")
                        dsRtn.Tables.Add(ObjtblIncome)
                        ObjtblIncome = DsSel.Tables("CUS_tShrAcctMst").Copy
                        dsRtn.Tables.Remove("CUS_tShrAcctMst")
                        dsRtn.Tables.Add(ObjtblIncome)

                        If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                            ObjtblDepndent = DsSel.Tables("CUS_tDependentDetl").Copy
                            dsAddRef1.Tables.Add(ObjtblDepndent)
                            dsAddRef1.Tables(0).TableName = "ITEMDET"
                            dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAddRef1)
                        End If


                        dss = New DataSet

                        ObjtblIdMemtype = DsSel.Tables("CUS_tMemSubmittedId").Copy
                        dss.Tables.Add(ObjtblIdMemtype)
                        dss.Tables(0).TableName = "ITEMDET"

                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                        'Address resolving
                        Dim strAdd(2) As String
                        dsO = New DataSet()
                        strAdd = objadd.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                        If strAdd(0) = "-1" Then
                            dsO = New DataSet()
                            dsO = objTDll.FnXMLToDS(strAdd(1), "")

                            dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsO)
                        End If
                        'Address resolving end
                        If DsSel.Tables.Contains("CUS_tAcctCharges") Then
                            If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                ObjtblCharges = DsSel.Tables("CUS_tAcctCharges").Copy
                                dsRtn.Tables.Remove("CUS_tAcctCharges")
                                dsRtn.Tables.Add(ObjtblCharges)
                            End If
                        End If
                        dsO = New DataSet()
                        ' The constitution type looked up from the code decides the layout, and
                        ' mode "H" makes it read-only.
                        strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode"))
                        dsO = objTDll.FnXMLToDS(strLclRet(1), "")
                        If dsO.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem", strOPRTN)
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If
                        Call Fntask(dsRtn, strOPRTN, strConstType)

                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, _
                                StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                        Dim objReceDS(2) As DataSet
                        objReceDS(0) = New DataSet()
                        StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                        If StrRetLcl(0) = "-1" Then
                            objReceDS(0) = objTDll.FnXMLToDS(StrRetLcl(1), "")

                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", objReceDS(0).Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", objReceDS(0).Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", objReceDS(0).Tables(0).Rows(0)("LstModDt"))

                        End If

                        StrRet(0) = "-1"
                    End If
                ElseIf strOPRTN = "V" Then
                    ' View mode: key validation runs on ds and the existence check on dsRtn; an
                    ' existence failure returns "1".
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If Ret(0) = "0" Then
                        StrRet(0) = Ret(0)
                        StrRet(1) = Ret(1)
                        Return StrRet
                    End If
                    If Ret(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        End If
                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelCusDetl(strUnqID, StrBrId, strCusId), "")

                        If DsSel.Tables.Contains("CUS_tCusMst") Then
                            If DsSel.Tables("CUS_tCusMst").Rows.Count > 0 Then
                                ObjtblIncome = DsSel.Tables(0).Copy
                                dsRtn.Tables.Remove("CUS_tCusMst")
                                dsRtn.Tables.Add(ObjtblIncome)
                                If DsSel.Tables.Contains("CUS_tShrAcctMst") Then
                                    If DsSel.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                                        ObjtblIncome = DsSel.Tables("CUS_tShrAcctMst").Copy
                                        dsRtn.Tables.Remove("CUS_tShrAcctMst")
                                        dsRtn.Tables.Add(ObjtblIncome)
                                    End If
                                End If
                                If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                                    ObjtblDepndent = DsSel.Tables("CUS_tDependentDetl").Copy
                                    dsnew = New DataSet
                                    dsnew.Tables.Add(ObjtblDepndent)
                                    dsnew.Tables(0).TableName = "ITEMDET"
                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew)
                                End If
                                ObjtblIdMemtype = DsSel.Tables("CUS_tMemSubmittedId").Copy
                                dss = New DataSet
                                dss.Tables.Add(ObjtblIdMemtype)
                                dss.Tables(0).TableName = "ITEMDET"
                                dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                                If DsSel.Tables.Contains("CUS_tAcctCharges") Then
                                    If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                        ObjtblCharges = DsSel.Tables("CUS_tAcctCharges").Copy
                                        dsRtn.Tables.Remove("CUS_tAcctCharges")
                                        dsRtn.Tables.Add(ObjtblCharges)
                                    End If
                                End If

                                Dim dsAdd1 As New DataSet
                                Dim strAdd(2) As String
                                ' View reads addresses through FuncViewAddDetail rather than the
                                ' fetch call used by the other modes.
                                strAdd = objadd.FuncViewAddDetail(strUnqID, strCusId, "CUS", "")
                                If strAdd(0) = "-1" Then
                                    dsAdd1 = New DataSet
                                    dsAdd1 = objTDll.FnXMLToDS(strAdd(1), "")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAdd1)
                                End If
                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, _
                                       StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                Dim objReceDS(2) As DataSet
                                objReceDS(0) = New DataSet()
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                If StrRetLcl(0) = "-1" Then
                                    objReceDS(0) = objTDll.FnXMLToDS(StrRetLcl(1), "")

                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", objReceDS(0).Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", objReceDS(0).Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", objReceDS(0).Tables(0).Rows(0)("LstModDt"))

                                End If

                                StrRet(0) = "-1"
                            End If
                        Else
                            ' No master table in the result gives status "0" and message P019.
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")
                        End If
                    End If
                End If
                ' Set on every path that reaches here, so the screen knows to load its checklist
                ' boxes.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch Ex As Exception
                Throw
            Finally

                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

#Region "Function call on deleting the records"
        ''' <summary>
        ''' Deletes a customer in one serializable transaction. When FnCusMstAppChk answers "-1",
        ''' FnCusChkChildexist runs first and any rows it reports block the delete; any other answer
        ''' goes straight to deletion. Deletion removes pending records and then the master, and
        ''' each step must return "-1" for the next to run. Element 0 of the result is "-1" on
        ''' commit and "0" on rollback; element 1 holds the message XML from the last step that ran.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try

                Dim strDelete(2) As String
                Dim StrChkChildExist(2) As String
                Dim dsAppRet As New DataSet
                Dim strErrDesc As String
                Dim dsValException As New DataSet
                Dim strMsgParam As String
                strDelete(0) = "-1"
                StrChkChildExist(0) = "-1"
                dsAppRet = New DataSet
                strAppRet(0) = "-1"
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                StrBrId = ds.Tables(0).Rows(0)("BrId")
                strCusId = ds.Tables(0).Rows(0)("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Screen key of branch and customer, e.g. "001|45", used for the pending-record
                ' delete.
                strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
                strTblName = ds.Tables(0).TableName
                ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")

                Call objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                ' The parsed request is serialized again and passed whole to FnDelCusMst.
                strXml = objTDll.FnDSToXML(ds)
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' tranmode2 is set right after the begin, so the Finally block rolls back if
                ' anything throws before the explicit commit or rollback.
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.Serializable)
                tranmode2 = True
                Dim stracct As String
                stracct = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
                If stracct = "-1" Then
                    'Delete Members Childs in dep detail and submitid
                    strDelete = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                    If strDelete(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' Reported child rows: every ERRORNO and VALUE pair becomes a VALIDATION
                    ' message, the master is left alone and the transaction rolls back.
                    If strDelete(0) <> "-1" Then

                        dsValException = objTDll.FnXMLToDS(strDelete(1), "")

                        For IntVald = 0 To dsValException.Tables(0).Rows.Count - 1
                            strErrDesc = objTDll.FNReadResource(dsValException.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")
                            strMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(dsValException.Tables(0).Rows(IntVald)("VALUE"), strErrDesc)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsValException.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strMsgParam, "")
                            strDelete(0) = "0"
                            strDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next
                    Else
                        'Delete Member Details from Authentic table
                        strDelete = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        ' Pending-approval records for the menu and screen key must go first; a
                        ' failure here stops the master delete.
                        If strDelete(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If strDelete(0) = "-1" Then
                            strDelete = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If strDelete(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            'If Deleting Parent table = "-1" then only operation is commited into the database
                            If strDelete(0) = "-1" Then
                                ' P002 reports the delete; the response carries the screen from
                                ' ds.
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                strDelete(0) = "-1"
                                strDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                ' A failed master delete passes its own message text through as
                                ' the response messages.
                                strerrmsg = strDelete(1)
                                strDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            ' Failed pending delete: E001 and code "1" are placed in the step
                            ' result, but element 0 of the method's result comes from the rollback
                            ' and is "0".
                            strDelete(0) = "1"
                            strDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    strDelete = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If strDelete(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If strDelete(0) = "-1" Then
                        strDelete = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If strDelete(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If strDelete(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strDelete(0) = "-1"
                            strDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = strDelete(1)
                            strDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strDelete(0) = "1"
                        strDelete(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    tranmode2 = False
                    strAppRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    tranmode2 = False
                    strAppRet(0) = "0"
                End If
                ' Only element 1 of the step result is returned; element 0 reflects commit or
                ' rollback.
                strAppRet(1) = strDelete(1)
                Return strAppRet


            Catch Ex As Exception
                Throw
            Finally
                'if transaction is in progress then only rollback
                If tranmode2 = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#End Region

        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim ColnVal As New Collection
                Dim Coln As New Collection
                Dim DsList As New DataSet
                Dim strListXml As String

                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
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
                    Coln.Add("@P_PrdID")
                    ColnVal.Add(strPrdId)
                End If

                ObjWELNONO.FuncInitComp()
                ' The list query runs on the connection opened above under strUnqID, which the
                ' Finally block closes.
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, ColnVal, Coln)

                strListXml = objTDll.FnDSToXML(DsObj)
                Return strListXml
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

#End Region

#Region "Calling all validation events from Button,keyevent and Text change"
        ''' <summary>
        ''' Handles a change in the control named by ctrlname. TXTConstCode validates the
        ''' constitution, CBOCustomerType redraws the layout, and TXTPrdID validates the product and
        ''' loads its share type, repatriation flag and charges. Element 0 is "-1" unless a
        ''' validation failed ("0"); element 1 is always the full screen XML, including any V002
        ''' message.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Dim strConstcodeLcl As Object
            Dim strConstypeLcl As String
            Dim DsLcl As New DataSet
            Dim strErr As String
            Try
                Dim strReturn(2) As String

                ' strLclRet is a field, so element 0 is reset before the checks decide it.
                strLclRet(0) = "-1"

                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")

                strConstcodeLcl = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' An empty code skips the check. A valid code stores its constitution type in
                ' ConstypeHdn and redraws the layout as "I" for Individual or "O" for anything
                ' else.
                If strConstcodeLcl <> "" And ctrlname = "TXTConstCode" Then

                    strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, strConstcodeLcl)

                    If strLclRet(0) = "-1" Then
                        DsLcl = objTDll.FnXMLToDS(strLclRet(1), "")
                        If DsLcl.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            strConstypeLcl = "I"
                        Else
                            strConstypeLcl = "O"
                        End If

                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = DsLcl.Tables(0).Rows(0)("ConstType")

                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            Call FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            Call FntaskMember(dsRtn, "NonMem")
                        End If

                        Call Fntask(dsRtn, "", strConstypeLcl)
                    Else
                        'fail
                        StrtblNm = "CUS_tCusMst"
                        ' Invalid code: message V002 with the field's configured caption filled
                        ' in.
                        StrFldNm = "ConstCode"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strErr = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strErr, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If

                End If
                ' A customer type change always redraws with the individual layout, whatever
                ' ConstypeHdn holds.
                If ctrlname = "CBOCustomerType" Then
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        Call FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        Call FntaskMember(dsRtn, "NonMem")
                    End If
                    Call Fntask(dsRtn, "", "I")
                End If

                If strPrdId <> "" And ctrlname = "TXTPrdID" Then

                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)

                    If strLclRet(0) = "-1" Then
                        'pass
                        dss = New DataSet
                        ' Product details: HasRepatriate fills the repatriation flag, PrdShrtDesc
                        ' fills ShrType, and the layout is redrawn from the stored constitution
                        ' type.
                        dss = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                        If dss.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dss.Tables(0).Rows(0)("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dss.Tables(0).Rows(0)("PrdShrtDesc")

                            If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                                strConstypeLcl = "I"
                            Else
                                strConstypeLcl = "O"
                            End If

                            If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                Call FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                Call FntaskMember(dsRtn, "NonMem")
                            End If
                            Call Fntask(dsRtn, "", strConstypeLcl)
                        End If
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        ' Element 0 is compared with the number -1, so VB converts the string for
                        ' the comparison; with no charge rows the field stays empty.
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                ' Joins the product's charge IDs with "|" and no trailing
                                ' separator, so C1, C2 and C3 give "C1|C2|C3". The result
                                ' replaces the ChargeId in the request.
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                                End If

                            Next
                        End If
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strErr = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strErr, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If

                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet
            Catch Ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        'Function call on (Eg:-Textonchnage and keydown)
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            ' Sets the state of the individual-detail controls by appending rows to TBLOMTASK
            ' through FnTaskGroup. It never clears the table, so rows already there from
            ' FntaskMember or the request stay in front. Modes "U" and "H" become read-only, and
            ' "AM" first adds a read-only TXTPrdID row. strCons "I" shows the individual fields;
            ' any other value hides their rows.
            Dim strappid As String
            Dim blnRet As Boolean

            Try
                blnRet = False
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "AM" Then
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", Nothing, True)
                End If
                ' Editable layout: individual fields are enabled and visible; for other
                ' constitutions they are disabled and their rows hidden.
                If strmode <> "ReadOnly" Then

                    ' The flags after the control name are, in order: enable, visible, read-only,
                    ' row-hide and clear.
                    If strCons = "I" Then
                        FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", Nothing, True)
                    End If

                Else
                    ' Read-only layout: individual fields stay visible but locked; for other
                    ' constitutions they are locked and their rows hidden.
                    If strCons = "I" Then
                        FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", Nothing, True)
                    Else
                        FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", Nothing, True)
                    End If

                End If

            Catch Ex As Exception
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Rebuilds TBLOMTASK from scratch: it removes the table, adds a new one with one blank row
        ''' and seven string columns, then appends rows for the member fields. The DataSet must
        ''' already contain TBLOMTASK, because Remove by name throws when the table is absent. "Mem"
        ''' shows the share account, product and charge controls and, when WhetherRepatriate is
        ''' "Yes", the repatriation fields; "NonMem" hides them; any other type leaves only the
        ''' blank row.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Dim strappid As String
            Dim TxnTaskDt As System.Data.DataColumnCollection
            Dim DRWTxnTask As DataRow
            Dim blnRet As Boolean
            Try
                blnRet = False
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' This first row stays empty, because FnTaskGroup with IsNewDataRow always writes
                ' to a newly appended row.
                DRWTxnTask = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(DRWTxnTask)
                TxnTaskDt = ds.Tables("TBLOMTASK").Columns
                With TxnTaskDt
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With
                strappid = ""
                If strCusType = "Mem" Then
                    strappid = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strappid = "HideMemDet"
                Else
                    strappid = ""
                End If

                ' "U" and "H" both mean read-only, as in Fntask.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strappid = "ShowMemDet" Then
                    ' Read-only member layout: controls are visible but disabled, and the account
                    ' and repatriation flag are also marked read-only.
                    If strmode = "ReadOnly" Then

                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", Nothing, True)

                        ' The flag must be exactly "Yes"; any other value hides the landing,
                        ' leaving, country and constituent fields.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", Nothing, True)

                        Else
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", Nothing, True)

                        End If
                    Else
                        FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", Nothing, True)

                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", Nothing, True)

                        Else
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", Nothing, True)

                        End If
                    End If
                ElseIf strappid = "HideMemDet" Then
                    ' Non-member layout: controls are enabled but hidden with their rows, whatever
                    ' the mode.
                    FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", Nothing, True)

                    FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", Nothing, True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", Nothing, True)

                End If

            Catch Ex As Exception
                Throw
            Finally

            End Try
        End Function
#End Region

        ''' <summary>
        ''' Schema passed to every FuncGetXMLString parse and to the data layer before approval; it
        ''' must be set before any entry point runs.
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
        ''' Caption XML used to name fields in messages; it is copied onto the business layer before
        ''' validation.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property


        ''' <summary>
        ''' Returns the next value for a purpose. An empty current value means the sequence does not
        ''' exist yet, so it is initialised with fixed settings and read with the given prefix and
        ''' suffix. Otherwise the next value is read for strlocation and prefix and suffix are not
        ''' passed. The result is the Value column of the first row of the returned XML.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim strVal As String
                Dim strRetXML As String
                With objseq
                    'strVal is to check whether the sequence exists for the branch
                    'If yes it returns the xml with the value
                    'If not it should initiate the same to that branch
                    strVal = .GetCurrentValue(strUnqID, Purpose, "")
                    If strVal = "" Then
                        'Initialising sequence for first time for a given branch
                        Call .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strRetXML = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return objTDll.FnXMLToDS(strRetXML, "").Tables(0).Rows(0)("Value")
                    Else
                        strRetXML = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(strRetXML, "").Tables(0).Rows(0)("Value")
                    End If
                End With


            Catch Ex As Exception
                Throw
            Finally


            End Try
        End Function

        'Function to group Task

        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            ' Writes one control's state into TBLOMTASK. With IsNewDataRow the target index equals
            ' the current row count, so a row is always appended: a table holding one blank row
            ' gets its first entry at index 1. Without it the last row is overwritten. A flag left
            ' as Nothing (character zero) is written as an empty string, and arguments such as "y"
            ' are passed as their first character.
            Dim iRow As Integer
            Dim DRWTxnTask As DataRow
            Try
                ' Requires TBLOMTASK with the seven columns FntaskMember creates; an empty table
                ' with IsNewDataRow False gives index -1 and throws.
                iRow = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow Then
                    iRow = iRow + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= iRow Then
                        DRWTxnTask = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(DRWTxnTask)
                    End If
                End If

                dsTask.Tables("TBLOMTASK").Rows(iRow)("CTLID") = CtlID

                If Not yRnEnable = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("ENABLE") = ""
                End If

                If Not yRnVisible = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("VISIBLE") = ""
                End If

                If Not yRnReadOnly = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("READONLY") = ""
                End If

                If Not yRnRowHide = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("ROWHIDE") = ""
                End If

                If Not yRnClearCtl = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("CLEARCTL") = ""
                End If

                ' Nothing and an empty string compare equal here, so either one writes an empty
                ' FOCUSTOCTRL.
                If Not FocusToCtlID = Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(iRow)("FOCUSTOCTRL") = ""
                End If

            Catch Ex As Exception
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Stamps one address fragment according to the operation. NC and GC consult FnChkApprv
        ''' ("0" gives approval by "Auto", otherwise waiting for approval) and set PURPOSE, ID and
        ''' SUBID; MC sets only modification user and time. A marks the fragment approved either
        ''' way, adding approver and time only when FnChkApprv answers "0". Every tag gets the
        ''' creation fields, and the caller strips and rewraps the returned attribute-form XML.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim dsFnAsgnAddsDS As New DataSet
                Dim strApp(2) As String
                Dim strAddsRetVal As String
                Dim dtFnAsgnAddsDt As New DataTable

                dsFnAsgnAddsDS = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ' FnChkApprv is called once per address, inside the caller's loop.
                    strApp = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strApp(0) = "0" Then

                        FnAssignToDS(dsFnAsgnAddsDS, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsFnAsgnAddsDS, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    FnAssignToDS(dsFnAsgnAddsDS, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsFnAsgnAddsDS, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsFnAsgnAddsDS, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsFnAsgnAddsDS, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsFnAsgnAddsDS, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    strApp = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If strApp(0) = "0" Then
                        FnAssignToDS(dsFnAsgnAddsDS, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsFnAsgnAddsDS, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsFnAsgnAddsDS, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsFnAsgnAddsDS, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsFnAsgnAddsDS, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsFnAsgnAddsDS, "SUBID", SubID, "ITEMDET")
                End If

                ' The creation fields are set for every tag, including ones that match no branch
                ' above; the fragment must contain an ITEMDET table.
                FnAssignToDS(dsFnAsgnAddsDS, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsFnAsgnAddsDS, "CRTDDT", AccessdDt, "ITEMDET")
                strAddsRetVal = objTDll.FnXMLInAttrFrmt(dsFnAsgnAddsDS)
                Return strAddsRetVal
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Sets one column to the same value on every row of a named table, adding it as a String
        ''' column when absent. An empty value writes nothing: an existing column keeps its values
        ''' and a new one stays null. For example, adding Approve "Y" to a three-row table sets all
        ''' three rows.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try
                Dim intCount As Integer

                ' TblNumber goes to the Tables indexer as a String, so it is looked up as a table
                ' name.
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For intCount = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If Not ItmVal = "" Then
                            DSet.Tables(TblNumber).Rows(intCount)(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If Not ItmVal = "" Then
                        For intCount = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                            DSet.Tables(TblNumber).Rows(intCount)(ItmName) = ItmVal.ToString
                        Next
                    End If
                End If
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Adds the column without checking for it, so a second call with the same name throws
        ''' DuplicateNameException. Only row 0 receives the value, and a table with no rows throws.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Same contract as FnAssignToDS: the value goes to every row whether or not the column
        ''' existed. StrTblNum is likewise a table name, not an index. Approval relies on this so
        ''' the audit values from FnApprove reach every grid row.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim IntColumnCount As Integer
            Dim boolItmFound As Boolean = False
            Try

                ' The column is searched for by an exact name comparison rather than
                ' Columns.Contains.
                For IntColumnCount = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(IntColumnCount).ColumnName = strItmName Then
                        boolItmFound = True
                        Exit For
                    End If
                Next IntColumnCount
                If boolItmFound = False Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If

                ' An empty value leaves every row unchanged, as in FnAssignToDS.
                For IntColumnCount = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If Not strItmVal = "" Then
                        DSet.Tables(StrTblNum).Rows(IntColumnCount)(strItmName) = strItmVal.ToString
                    End If
                Next

            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
    End Class
End Namespace
