Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_WELNONO
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.CUS.DAL


Namespace OM_CustInfo


    ''' <summary>
    ''' Business object for the customer master screen
    ''' </summary>
    Public Class OM_CustomerMaster
        ''' <summary>
        ''' Each public entry point refills the fields below through FnAssgnEvToStr and then works
        ''' on them, so one instance serves one call at a time. Values left by one call remain in
        ''' the fields for the next call.
        ''' </summary>
        Dim objBbkConfig As New CBS_Config
        ''' <summary>
        ''' Business-rule checker used for the checksum, key validation and existence checks. The
        ''' save and fetch paths copy _ScrXmlSchema and _ScrXmlCaption into it right before calling
        ''' FnChkSum, FnKeyvaldtn or FnChkExists. A change to either property therefore reaches it
        ''' only at the next such call.
        ''' </summary>
        Dim objBL As New clsBL_CustomerMaster
        ''' <summary>
        ''' Draft store. NF inserts a draft under ScrMVal, GF updates and GC deletes the one keyed
        ''' by HDU_PK_ID, and the G fetch reads it back. Each call takes strUnqID, so it runs on the
        ''' connection, and any transaction, opened for that key.
        ''' </summary>
        Dim objdraft As New DAL_Draft
        ''' <summary>
        ''' Customer data access: constitution lookups, master insert and update, detail and
        ''' description selects, the child checks and the delete. Every call passes strUnqID, so its
        ''' work joins whatever transaction is open on that key when it runs.
        ''' </summary>
        Dim objdal As New clsDAL_CustomerMaster
        ''' <summary>
        ''' Used only for FuncIsValidConstitution. The first table of its result supplies ConstType,
        ''' which chooses the individual or other-constitution control layout in the history fetch
        ''' and on the ConstCode event.
        ''' </summary>
        Dim objdalcom As New clsDAL_CusComFunctions
        ''' <summary>
        ''' Supplies the record-status ev values after a fetch through FnReturnRecStatusEnt, and the
        ''' list items returned by FnRtnListItem. FuncInitComp is called on it before FnRtnListItem.
        ''' </summary>
        Dim ObjWELNONO As New clsWELNONO
        ''' <summary>
        ''' String and XML helper. FnXMLToDS and FnDSToXML convert between XML and DataSet,
        ''' FnXMLInEltFrmt and FnXMLInAttrFrmt switch a grid between element and attribute form, and
        ''' FNReadResource returns the message text for a code in the user's language.
        ''' </summary>
        Dim objTDll As New StrManip
        ''' <summary>
        ''' Reads ev values out of ColnEntVar with FnRtnEntColValue and rewrites them with
        ''' FnChngEntColValues. A rewritten value reaches the screen only when FuncSetXMLString
        ''' serialises ColnEntVar after the change.
        ''' </summary>
        Dim objWELNONOGEN As New clsWELNONOGEN
        ''' <summary>
        ''' Parses screen XML into ColnEntVar and a DataSet, rebuilds the reply from both plus the
        ''' message block, and grows that block one message at a time with FuncAppendMessage.
        ''' </summary>
        Dim objXMLMsg As New clsXMLMessage
        ''' <summary>
        ''' Connection and transaction manager keyed by strUnqID. Every public entry point that
        ''' opens a connection closes it in its Finally block. The save and delete paths also begin
        ''' a transaction there and must settle it with a commit or a rollback before the close.
        ''' </summary>
        Dim objtxn As New DAComCon
        ''' <summary>
        ''' Sequence service used by FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. GetNextValue returns
        ''' XML whose first table carries the number in a column named Value.
        ''' </summary>
        Dim objseq As New DAComCon_SeqCreator
        ''' <summary>
        ''' Approval queue. FnChkApprv tells whether a menu's changes are approved at once. The
        ''' other calls insert, update, fetch, approve, reject and delete the queued screen XML,
        ''' which is keyed by menu, ScrMVal and operating branch.
        ''' </summary>
        Dim objuna As New TTUnAuthorized
        ''' <summary>
        ''' Address store. FuncSetToDB writes a NewDataSet of ITEMDET rows in one call.
        ''' FuncFetchAddDetail and FuncViewAddDetail read a customer's addresses back, and the fetch
        ''' paths put them into the ADDRESS field.
        ''' </summary>
        Dim objadd As New DAL_Address
        ''' <summary>
        ''' ColnEntVar holds the ev variables parsed from the screen XML. FnRtnEntColValue reads
        ''' them, FnChngEntColValues changes them, and FuncSetXMLString writes them back into the
        ''' reply.
        ''' </summary>
        Dim ColnEntVar() As Collection
        Dim _ParentMnuId As String
        Dim _ScrXmlSchema As String
        Dim _ParentXML As String
        ''' <summary>
        ''' Serialised dsRtn that is sent to the approval queue. It is rebuilt right before each
        ''' FnInsertUnAuth or FnUpdateUnAuth call, so the queued XML includes every grid and address
        ''' change made up to that point.
        ''' </summary>
        Dim strScrChangXML As String
        Dim _ScrXmlCaption As String
        Dim _ParentScrId As String

        ''---Declarations for FnSetToDB
        Dim strCrtdBy As String
        ''' <summary>
        ''' Menu id taken from evMnuId. It is part of strUnqID and is the menu key passed to
        ''' FnChkApprv and to the queue inserts, updates and deletes, as well as to the draft
        ''' insert.
        ''' </summary>
        Dim StrMnuId As String

        Dim strerrmsg1 As String
        Dim SelectedItems As String
        Dim StrChrgId As String
        ''' <summary>
        ''' Set to "0" only in the NC and GC auto-approval branch of FnSetToDB. FnSetToDB clears it
        ''' to "" at the start of each call, so the P020 message cannot come from an earlier save.
        ''' </summary>
        Dim strapprove As String
        ''' <summary>
        ''' Key read from TBLCONTROLDEF.HDU_PK_ID. GF updates and GC deletes the draft by it, G and
        ''' U load the stored screen by it, and H passes it to the history select.
        ''' </summary>
        Dim strPKID As String
        ''' <summary>
        ''' Customer's branch, read from the screen's BrId. FnChkChildApproval overwrites it with
        ''' the BrID of the dataset it is given, so its value after that call comes from that
        ''' dataset.
        ''' </summary>
        Dim StrBrId As String
        Dim strchecksum As String
        ''' <summary>
        ''' Commit decision for the current save or delete: "-1" means every step so far succeeded
        ''' and "0" means at least one failed. FnSetToDB and FnDeleteFrmDB set it to "-1" before
        ''' their first write, and the steps after that only ever move it to "0".
        ''' </summary>
        Dim StrCommitFld As String
        Dim stradd As String
        Dim strCrtdDtTime As String
        ''' <summary>
        ''' Message block returned inside the reply. Each FuncAppendMessage call takes the current
        ''' block and returns it with one more message, so the messages appear in the order the
        ''' steps ran.
        ''' </summary>
        Dim strerrmsg As String
        Dim strlang As String
        Dim strTblName As String
        ''' <summary>
        ''' Operation tag from evOprtnTag. FnSetToDB acts on NC, GC, MC, NF, GF, A and R,
        ''' FnFetchFrmDB acts on M, N, G, U, H and V, and FnAssignAddsToDS treats NC and GC alike.
        ''' </summary>
        Dim strOPRTN As String
        ''' <summary>
        ''' Connection key for objtxn, built in FnAssgnEvToStr. Every DAComCon, queue, draft and
        ''' data-access call made while one request runs passes this same value.
        ''' </summary>
        Dim strUnqID As String
        ''' <summary>
        ''' BrId and CusID joined by "|". It is the record key passed to the approval queue and to
        ''' the draft insert.
        ''' </summary>
        Dim strScrMnVal As String
        ''' <summary>
        ''' Message code set in the A branch of FnSetToDB, from the FnApprove status and from the
        ''' outcome of the steps that follow it.
        ''' </summary>
        Dim strMsgID As String
        Dim StrFldNm As String
        ''' <summary>
        ''' StrtblNm and StrFldNm name the table and field whose screen caption is inserted into a
        ''' V002 validation message in FnCallFrmUIEvent.
        ''' </summary>
        Dim StrtblNm As String
        Dim mode As String
        Dim strconn As String
        Dim strPrdId As String
        ''' <summary>
        ''' Display text stored with drafts and queue entries. Every entry point that sets it copies
        ''' the MemLName of the screen's CUS_tCusMst row.
        ''' </summary>
        Dim StrDispFld As String
        Dim strCusId As String
        Dim StrMsgParam As String
        Dim strscreenxml As String
        ''' <summary>
        ''' Operating branch from evBrId, passed as the branch key to the approval-queue calls. The
        ''' customer's own branch is read from the screen's BrId instead.
        ''' </summary>
        Dim StrOprBrId As String
        ''' <summary>
        ''' "Y" while a transaction begun by FnSetToDB has not been settled. Each commit or rollback
        ''' in FnSetToDB sets it to "N", and the Finally block rolls back when it is still "Y".
        ''' </summary>
        Dim strtxnflag As String
        Dim strScrID As String
        Dim tranmode1, tranmode2 As Boolean
        ''' <summary>
        ''' With As New on a declaration of several names, each name gets its own DataSet. In
        ''' FnSetToDB, ds holds the screen as received and is only read, which is why grids and the
        ''' GF draft are taken from it; dsRtn is the copy that is edited, saved and returned.
        ''' </summary>
        Dim dsRtn, dsBy, ds, DsSel, dss As New DataSet
        Dim dsdraft As New DataSet
        Dim dsChrgTmp As New DataSet
        Dim dsnew As New DataSet
        Dim DsObj As New DataSet
        Dim dsAddRef As New DataSet
        Dim dsAdd As New DataSet
        Dim dsDesc As New DataSet
        ''' <summary>
        ''' dssupd holds the approval row returned by FnApprove in the A branch. Its first column is
        ''' the queued screen XML, and every further column is copied onto the approved screen.
        ''' </summary>
        Dim dssnew, dssupd As New DataSet
        Dim dsreturn As New DataSet
        Dim DRW As DataRow
        ''' <summary>
        ''' Reused address row. The address loops overwrite this single row for each address instead
        ''' of adding one row per address, and serialise it after each pass.
        ''' </summary>
        Dim dradd As DataRow
        ''' <summary>
        ''' Result arrays use slot 0 for status, "-1" on success, and slot 1 for the message XML or
        ''' screen XML.
        ''' </summary>
        Dim StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2) As String
        ''' <summary>
        ''' Result of the charge fetch for the product typed in TXTPrdID. Slot 1 holds the charge
        ''' rows whose IDs are joined into ChargeId.
        ''' </summary>
        Dim strChargeID(2) As String
        Dim Ret(2) As String
        Dim RetDesc(2) As String
        ''' <summary>
        ''' Result of the most recent inner call. FnFetchFrmDB and FnCallFrmUIEvent write into its
        ''' slots directly, so it must already hold an array, which the declaration with two slots
        ''' gives it.
        ''' </summary>
        Dim strLclRet(2) As String
        ''' <summary>
        ''' Approval check result. In the A branch of FnSetToDB it holds the FnApprove status in
        ''' slot 0 and the approval row XML in slot 1.
        ''' </summary>
        Dim strAppRet(2) As String
        Dim StrSelChkLstItems() As String
        ''' <summary>
        ''' inti is a class field loop counter. FnSetToDB declares its own local inti, which hides
        ''' this one.
        ''' </summary>
        Dim inti As Integer
        ''' <summary>
        ''' Loop counter over the child records reported by FnCusChkChildexist when FnDeleteFrmDB
        ''' finds that the customer still has children.
        ''' </summary>
        Dim IntVald As Integer

        ''' <summary>
        ''' The constructor does no work; every helper object above is created by its field
        ''' initializer when the instance is built.
        ''' </summary>
        Public Sub New()

        End Sub

        '---Function to set the Default Values in Screen XML'
        Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' Builds the reply for a blank new screen. It parses the incoming XML, fills branch,
            ' business date and fixed placeholder values, looks up the default constitution and
            ' returns the rebuilt XML with status "-1".
            Try
                Dim dsTmp As New DataSet
                ' This local StrRet hides the class field of the same name, so the reply array is
                ' new for each call and an array left by an earlier call is not touched.
                Dim StrRet(2) As String

                dsTmp.DataSetName = "DETAIL"

                ' This call must come first, because it sets strconn and strUnqID, and the
                ' connection opened further down needs both of them.
                FnAssgnEvToStr(strXml, ColnEntVar, dsTmp)
                ' The XML is parsed twice: once into dsTmp to fill the ev fields, and once into
                ' dsRtn, which is changed and returned.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ''-----Assign default values'

                ''assign current branch''
                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                ' Business date and operating branch come from the ev values, not from the screen,
                ' so whatever the screen sent in these two fields is replaced.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("BusnsDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                ' The new screen starts with these fixed values. The NC checksum is later built
                ' from whatever DOB holds at save time, so a DOB left at 01-01-1900 contributes
                ' "01011900" to it.
                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("IncTaxReq") = "Not-Avail"
                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("Occupation") = "Not-Avail"
                dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DOB") = "01-01-1900"
                ' The submitted-ID table must already hold a row in the parsed screen, because row
                ' 0 is written without a row count check.
                dsRtn.Tables("CUS_tMemSubmittedId").Rows(0).Item("IdNo") = "0"
                dsRtn.Tables("CUS_tMemSubmittedId").Rows(0).Item("IdShrtDescr") = "Not Avail"

                ''fetching constitution description''

                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' The query runs on the connection just opened for strUnqID. Its first table must
                ' hold at least one row, since row 0 is read below without a check.
                DsObj = objTDll.FnXMLToDS(objdal.Fn_CUS_sConstIndividual(strUnqID), "")
                ' Tables(0) is taken as the customer master table. The first row of the
                ' constitution query supplies its code, name and type.
                dsRtn.Tables(0).Rows(0).Item("ConstCode") = DsObj.Tables(0).Rows(0).Item("CONSTCODE")
                dsRtn.Tables(0).Rows(0).Item("DConstCode") = DsObj.Tables(0).Rows(0).Item("CONSTNAME")
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = DsObj.Tables(0).Rows(0).Item("ConstType")

                ' "-1" marks success. Slot 1 is the screen XML with the defaults, carrying the ev
                ' collection and any messages gathered while parsing.
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                ' Throw rethrows the same exception with its stack intact, and the Finally block
                ' still closes the connection on the way out.
                Throw
            Finally
                ' Runs on success and failure alike. FnInitPage begins no transaction, so only the
                ' close is needed here.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal value As String)
                _ParentScrId = value
            End Set
        End Property

        Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal value As String)
                _ParentMnuId = value
            End Set
        End Property

        Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal value As String)
                _ParentXML = value
            End Set
        End Property

        ''---Called from all functions, to populate COMMON varibales
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            ' Fills the common per-request fields from the ev values of the incoming XML. Each
            ' entry point that opens a connection calls it first, because strconn and strUnqID are
            ' set only here.
            Try
                ' ColnEntVar and the DataSet passed as DS are filled by this parse. The callers
                ' then keep using the class field ColnEntVar.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                ' The connection string is read from configuration on every call; nothing in the
                ' screen XML can change it.
                strconn = objBbkConfig.GetCnStr

                ' These reads take values from ColnEntVar as the parse above left it, so they
                ' reflect the current request only.
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")

                ' evBrId serves as the operating branch for the queue calls, while the customer's
                ' own branch comes from the screen's BrId.
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' strUnqID keys the connection and transaction in DAComCon. It is user, menu and
                ' time with spaces removed, so "U1", "M5" and "T 9" give "U1M5T9". Two requests
                ' with the same user, menu and time produce the same key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''---Saves data to the database--'
        Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Dim intRowNo As Integer
            Dim dsAppSch, dsAppfa, dsModDl, dsRetFreq As New DataSet
            Dim inti, intCol As Integer
            Dim strAddsXml, AutoNo, strConttype, strCustId, NewStrAdds, StrCommitFlds As String
            Dim AutoNum As Integer
            Dim strchecksumcerssai, strstrsubBK As String
            Dim crnxml, crnxmlnew, optn, optn1 As Object
            Dim strApprY, strApprN As String
            Dim stradds, strAppr, strSendtoEdit, ProcessCase As String
            Dim strDetailXml, strXmlDtls As String
            Dim strApprUnAuth, strSendtoEditUnAuth, strApprNo As String
            Dim dsnew1 As DataSet
            Dim intapp, inti1 As Integer
            Dim msgValue, TxnDate, flag, strscm As String
            Dim strRejRet() As String
            Dim ApprRej, strReqstStatus As String

            ' Each operation tag takes its own branch below. NC, GC and MC save the customer, NF
            ' and GF save drafts, and A and R settle a queued change. Each branch settles its own
            ' transaction before the shared reply at the end.
            Try
                StrCommitFlds = "0"
                ' Reset at the start because the field survives between calls. A "0" left by an
                ' earlier failed save would otherwise roll this one back.
                StrCommitFld = "-1"
                ' Cleared so that P020 is chosen only when this save took the auto-approval
                ' branch.
                strapprove = ""
                ' A fresh DataSet for each call, so the address code can add its ITEMDET table
                ' without clashing with a table left by an earlier call.
                dsAdd = New DataSet
                ' ds keeps the screen exactly as received. Several branches re-read the grids, and
                ' GF the whole screen, from it later.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' dsRtn is the working copy. Stamps, the new customer number and the address
                ' changes are applied to it, and the reply is built from it.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                StrBrId = CType(dsRtn.Tables(0).Rows(0).Item("BrId"), String)
                ' For MC, A and R this is the existing customer number. NC and GC replace it with
                ' the number drawn from the CUS sequence.
                strCustId = CType(dsRtn.Tables(0).Rows(0).Item("CusID"), String)

                ' HDU_PK_ID is the key that the draft calls use for this screen.
                strPKID = CType(dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID"), String)

                ' Both items are strings, so + concatenates: BrId "001" with CusID "0" gives
                ' "001|0". NC and GC rebuild the value once the real CusID is known.
                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("CusID")
                ' The name of the first table is used as the table part when the CusID caption is
                ' read for the P010 message.
                strTblName = dsRtn.Tables(0).TableName
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                ' MemLName becomes the display text stored with a draft or queue entry.
                StrDispFld = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

                ' AutoNo starts as the screen's AutoNum. NC and GC overwrite it with the value
                ' from the CUS sequence.
                AutoNo = CType(dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum"), String)

                ''--Begin Tran
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' NC and GC share this path; only GC deletes a draft at the end.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then

                    ''---validation checksum
                    strchecksum = ""

                    ' The checksum is the first two and last two letters of MemLName, then DOB
                    ' with its dashes removed, then the first letter of Gender. For MemLName
                    ' "ABCDEF", DOB "11-22-3344" and Gender "Male" it is "ABEF11223344M". A
                    ' one-letter surname is taken whole by both Left and Right, so "A" contributes
                    ' "AA".
                    strchecksum = Left(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("MemLName"), 2) _
                    & Right(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("MemLName")), 2) & Replace(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("DOB"), "-", "") _
                        & Left(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("Gender"), 1)

                    ' The checksum is written into the row before the dataset is serialised, so
                    ' FnChkSum and the later insert both see it.
                    dsRtn.Tables("Cus_tCusMst").Rows(0).Item("CheckSum") = strchecksum
                    ' strXml is replaced by the edited dataset; the input string is not read again
                    ' after this point.
                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' FnChkSum answers "0" when another customer matches this checksum. With
                    ' AllowOverride the save goes on, and SNo becomes the matching record's SNo
                    ' plus one, so an SNo of 2 gives 3. Without AllowOverride the match is
                    ' returned here, before any transaction is begun. AllowOverride arrives as a
                    ' string and is converted by the If, so it must be "True", "False" or numeric
                    ' text, or an InvalidCastException is thrown.
                    StrRet = objBL.FnChkSum(strUnqID, strXml, strCustId, AllowOverride)
                    ' Only "0" counts as a match. Any other status from FnChkSum lets the save
                    ' continue unchanged.
                    If StrRet(0) = "0" Then
                        If AllowOverride Then

                            ' StrRet(1) holds the matching record. Its first row supplies the SNo
                            ' that the new record's SNo is based on.
                            DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                            If DsSel.Tables.Count > 0 Then
                                strchecksumcerssai = DsSel.Tables(0).Rows(0).Item("CheckSum")
                                AutoNum = DsSel.Tables(0).Rows(0).Item("SNo") + 1
                                dsRtn.Tables(0).Rows(0).Item("SNo") = AutoNum
                            End If

                        Else
                            ' Nothing has been written yet, so returning here needs no rollback;
                            ' the Finally block only closes the connection.
                            Return StrRet

                        End If
                    End If

                    ' Key validation also runs before the transaction. If it fails, the call
                    ' returns with only the connection open, and Finally closes it.
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    ' A "0" from FnKeyvaldtn is returned as it stands, so the caller gets its
                    ' status and its message XML.
                    If strLclRet(0) = "0" Then
                        Return strLclRet
                    End If

                    ' Every write from here to the commit decision shares one ReadCommitted
                    ' transaction on the connection keyed by strUnqID. StrCommitFld starts at "-1"
                    ' and any failing step sets it to "0". In this branch nothing sets it back to
                    ' "-1", so a single failure rolls back all the writes.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dTxnIsoLevelReadCommitted)

                    ' The customer number is drawn from sequence CUS inside the transaction and
                    ' replaces whatever CusID the screen sent. It is then copied into the share
                    ' account's AcctID, NewCusID and AutoNum, and ScrMVal is rebuilt from it.
                    AutoNo = CType(FnSetAutoNum(strUnqID, "CUS", ""), String)

                    ' The constitution chosen on the screen must exist, because row 0 of the
                    ' lookup result is read without a row count check.
                    dsRetFreq = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")), "")

                    strConttype = dsRetFreq.Tables(0).Rows(0).Item("ConstType")
                    strstrsubBK = dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType")
                    If strstrsubBK = "ASRep" Or strstrsubBK = "ASNonRep" Or strstrsubBK = "ASInst" Then
                        strstrsubBK = "A"
                    ElseIf strstrsubBK = "BS" Then
                        strstrsubBK = "B"
                    Else
                        strstrsubBK = "N"
                    End If
                    ''Add auto num to CusID
                    strCustId = AutoNo
                    ' Trim removes spaces around the sequence value before it is stored. The
                    ' sequence must return a value: with none, FnSetAutoNum returns Nothing,
                    ' strCustId is Nothing, and Trim throws NullReferenceException.
                    dsRtn.Tables(0).Rows(0).Item("CusId") = (strCustId.Trim)
                    dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID") = (strCustId.Trim)

                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = (strCustId.Trim)

                    ' ScrMVal is "BrId|CusID". For example, BrId "001" with new CusID "1234" gives
                    ' "001|1234". This is the key passed to the unauth and draft calls for this
                    ' record.
                    strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("CusID")
                    ' ScrMVal and AutoNum in TBLCONTROL are kept in step with the new number, so
                    ' the reply and the queued screen both carry it.
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum") = AutoNo
                    strScrChangXML = objTDll.FnDSToXML(dsRtn)

                    ' The CusID caption from the caption XML becomes the message parameter,
                    ' followed by the number. For a caption "Customer Id" and number 1234 the text
                    ' is "Customer Id 1234".
                    StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                    ' This P010 message reports the newly assigned customer number under the CusID
                    ' caption.
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strCustId, "")

                    ''--check unauth
                    strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                    ' From here on, the Finally block treats the transaction as open and rolls it
                    ' back if an exception escapes.
                    strtxnflag = "Y"
                    ' "0" from FnChkApprv selects auto-approval, and the record is written as
                    ' approved by AUTO. Any other result writes it as pending, with SendToEdit
                    ' "Y".
                    If strLclRet(0) = "0" Then
                        strapprove = "0"

                        ' Copy makes a separate DataSet with the same tables and rows. All later
                        ' edits in this call go to the copy.
                        dsRtn = dsRtn.Copy
                        ' Each stamp is set on every row of CUS_tCusMst; a column the screen did
                        ' not send is added first.
                        FnAssignToDS(dsRtn, "LstApprvdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LstApprvdBy", "AUTO", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "SendToEdit", "N", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Approve", "Y", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Reject", "N", "CUS_tCusMst")

                        ' The dependant grid XML is parsed, passed through FnXMLInEltFrmt and
                        ' parsed again, so its rows form table ITEMDET. They are stamped and then
                        ' written back with FnXMLInAttrFrmt. An empty string, or a grid with no
                        ' rows, is left as it was sent.
                        crnxml = dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                        ' An empty grid XML skips the stamping, and the grid stays as it was sent.
                        If crnxml <> "" Then
                            dsAppSch = objTDll.FnXMLToDS(crnxml, "")
                            If dsAppSch.Tables.Count > 0 Then
                                If dsAppSch.Tables(0).Rows.Count > 0 Then
                                    crnxml = objTDll.FnXMLInEltFrmt(dsAppSch)
                                    dsAppSch = objTDll.FnXMLToDS(crnxml, "")
                                    dsAppSch.Tables(0).TableName = "ITEMDET"
                                    ' Every pass makes the same calls. A stamp column that is not
                                    ' yet in the grid is added and filled on all rows in the first
                                    ' pass. For a column that already exists, see FnAssignToDS.
                                    For inti = 0 To dsAppSch.Tables(0).Rows.Count - 1
                                        FnAssignToDS(dsAppSch, "LstApprvdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(dsAppSch, "LstApprvdBy", "AUTO", "ITEMDET")
                                        FnAssignToDS(dsAppSch, "SendToEdit", "N", "ITEMDET")
                                        FnAssignToDS(dsAppSch, "Approve", "Y", "ITEMDET")
                                        FnAssignToDS(dsAppSch, "CrtdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(dsAppSch, "CrtdBy", strCrtdBy, "ITEMDET")
                                        FnAssignToDS(dsAppSch, "Reject", "N", "ITEMDET")
                                    Next
                                    dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppSch)

                                End If
                            End If
                        End If

                        'Member Type
                        optn1 = dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                        ' Unlike the dependant grid, this grid has no empty or row check, and
                        ' Tables(0) is renamed below. Its XML must therefore parse to at least one
                        ' table.
                        dsAppfa = objTDll.FnXMLToDS(optn1, "")
                        optn1 = objTDll.FnXMLInEltFrmt(dsAppfa)

                        dsAppfa = objTDll.FnXMLToDS(optn1, "")
                        dsAppfa.Tables(0).TableName = "ITEMDET"
                        For inti = 0 To dsAppfa.Tables(0).Rows.Count - 1
                            FnAssignToDS(dsAppfa, "LstApprvdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(dsAppfa, "LstApprvdBy", "AUTO", "ITEMDET")
                            FnAssignToDS(dsAppfa, "SendToEdit", "N", "ITEMDET")
                            FnAssignToDS(dsAppfa, "Approve", "Y", "ITEMDET")
                            FnAssignToDS(dsAppfa, "CrtdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(dsAppfa, "CrtdBy", strCrtdBy, "ITEMDET")
                            FnAssignToDS(dsAppfa, "Reject", "N", "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppfa)

                        ' CStr throws on DBNull, so ChargeID must hold a string. An empty string
                        ' means no charges were chosen, and the charge row is then left unstamped.
                        SelectedItems = CStr(dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID"))

                        ' ChargeID holds the chosen charge IDs joined by "|", which is how
                        ' FnCallFrmUIEvent fills it. Any non-empty value stamps the charge row.
                        If (SelectedItems <> "") Then

                            FnAssignToDS(dsRtn, "LstApprvdDt", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LstApprvdBy", "AUTO", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "SendToEdit", "N", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Approve", "Y", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Reject", "N", "CUS_tAcctCharges")
                        End If

                        strApprY = "Y"

                        ' The third argument carries the approval flag: "Y" here, "N" in the
                        ' pending branch.
                        strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApprY, AllowOverride, strOPRTN)

                        ' Any status other than "-1" marks the save as failed but does not stop
                        ' the code. The address step below is skipped because it tests the same
                        ' status.
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    Else
                        ' FnAssignToDS skips empty values, so these two calls leave any existing
                        ' LstApprvdDt and LstApprvdBy untouched. A column they add stays DBNull.
                        FnAssignToDS(dsRtn, "LstApprvdDt", "", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LstApprvdBy", "", "CUS_tCusMst")
                        ' Pending stamps are SendToEdit "Y" and Approve "N", while CrtdDt and
                        ' CrtdBy are still filled from the request.
                        FnAssignToDS(dsRtn, "SendToEdit", "Y", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Approve", "N", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Reject", "N", "CUS_tCusMst")

                        crnxml = dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")

                        If crnxml <> "" Then
                            dsAppSch = objTDll.FnXMLToDS(crnxml, "")
                            If dsAppSch.Tables.Count > 0 Then
                                If dsAppSch.Tables(0).Rows.Count > 0 Then

                                    crnxml = objTDll.FnXMLInEltFrmt(dsAppSch)
                                    dsAppSch = objTDll.FnXMLToDS(crnxml, "")
                                    dsAppSch.Tables(0).TableName = "ITEMDET"
                                    For inti = 0 To dsAppSch.Tables(0).Rows.Count - 1
                                        FnAssignToDS(dsAppSch, "LstApprvdDt", "", "ITEMDET")
                                        FnAssignToDS(dsAppSch, "LstApprvdBy", "", "ITEMDET")
                                        FnAssignToDS(dsAppSch, "SendToEdit", "Y", "ITEMDET")
                                        FnAssignToDS(dsAppSch, "Approve", "N", "ITEMDET")
                                        FnAssignToDS(dsAppSch, "CrtdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(dsAppSch, "CrtdBy", strCrtdBy, "ITEMDET")
                                        FnAssignToDS(dsAppSch, "Reject", "N", "ITEMDET")
                                    Next

                                    dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppSch)

                                End If
                            End If

                        End If

                        optn1 = dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")

                        dsAppfa = objTDll.FnXMLToDS(optn1, "")
                        optn1 = objTDll.FnXMLInEltFrmt(dsAppfa)

                        dsAppfa = objTDll.FnXMLToDS(optn1, "")
                        dsAppfa.Tables(0).TableName = "ITEMDET"
                        For inti = 0 To dsAppfa.Tables(0).Rows.Count - 1
                            FnAssignToDS(dsAppfa, "LstApprvdDt", "", "ITEMDET")
                            FnAssignToDS(dsAppfa, "LstApprvdBy", "", "ITEMDET")
                            FnAssignToDS(dsAppfa, "SendToEdit", "Y", "ITEMDET")
                            FnAssignToDS(dsAppfa, "Approve", "N", "ITEMDET")
                            FnAssignToDS(dsAppfa, "CrtdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(dsAppfa, "CrtdBy", strCrtdBy, "ITEMDET")
                            FnAssignToDS(dsAppfa, "Reject", "N", "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppfa)
                        ' The charge row is stamped only when charges were chosen, exactly as in
                        ' the auto-approval branch.
                        SelectedItems = CStr(dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID"))

                        If (SelectedItems <> "") Then

                            FnAssignToDS(dsRtn, "LstApprvdDt", "", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LstApprvdBy", "", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "SendToEdit", "Y", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Approve", "N", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "Reject", "N", "CUS_tAcctCharges")

                        End If
                        strApprN = "N"
                        strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApprN, AllowOverride, strOPRTN)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If

                    ''----Address
                    If strLclRet(0) = "-1" Then

                        ' The copy lets the address XML be reparsed into dsModDl later without
                        ' touching dsRtn.
                        dsModDl = dsRtn.Copy
                        ' Item(0) reads the address XML by position, so the address column must
                        ' stay first in TBLCONTROL. Later code reads the same value by the name
                        ' ADDRESS.
                        strAddsXml = dsModDl.Tables("TBLCONTROL").Rows(0).Item(0)

                        ' An empty address XML skips the address save and the ADDRESS rewrite
                        ' below. The grid and queue steps after this block still run.
                        If strAddsXml <> "" Then

                            ' The raw XML is parsed, rewritten in element form and parsed again
                            ' before its columns are copied into ITEMDET.
                            dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")
                            strAddsXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")
                            ' dsAdd is a class field. Tables.Add throws DuplicateNameException if
                            ' ITEMDET is already present in it, so ITEMDET must not exist there
                            ' when this runs.
                            dsAdd.Tables.Add("ITEMDET")

                            ' One row is reused for every address. Each pass overwrites it column
                            ' by column, serialises it and hands it to FnAssignAddsToDS, which
                            ' adds the approval, ID and audit columns.
                            dradd = dsAdd.Tables("ITEMDET").NewRow
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                            ' stradd collects one serialised fragment per address, in row order.
                            stradd = ""
                            ' Rows are walked in order: three addresses produce three fragments,
                            ' which are joined further down.
                            For intRowNo = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For intCol = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If intRowNo = 0 Then
                                        ' Columns are created from the first address row only, so
                                        ' later rows must share the same column set.
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intCol).ColumnName)

                                    End If
                                    ' Values are copied by column position. This matches because
                                    ' the ITEMDET columns were added in the same order as the
                                    ' source columns.
                                    dsAdd.Tables("ITEMDET").Rows(0).Item(intCol) = dsAddRef.Tables(0).Rows(intRowNo).Item(intCol)

                                Next
                                ' The whole one-row dsAdd is serialised, so each fragment holds
                                ' exactly the current address.
                                strAddsXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                ' SubID "1" is passed for every address, and the current operation
                                ' tag decides which approval stamps FnAssignAddsToDS applies.
                                NewStrAdds = FnAssignAddsToDS("CUS", strCustId, "1", (strAddsXml), strCrtdDtTime, strCrtdBy, strOPRTN)
                                stradd = stradd + NewStrAdds
                            Next
                            ' Each fragment comes back wrapped in its own NewDataSet element. The
                            ' wrappers are stripped and one wrapper is put around the whole. For
                            ' example, <NewDataSet><ITEMDET a/></NewDataSet> and
                            ' <NewDataSet><ITEMDET b/></NewDataSet> become <NewDataSet><ITEMDET
                            ' a/><ITEMDET b/></NewDataSet>.
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")

                            stradd = "<NewDataSet>" + stradd + "</NewDataSet>"

                            ' One call saves every address at once inside the open transaction.
                            ' The third argument is "N" here; the MC auto-approved path and the A
                            ' path pass "Y".
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "N", "")

                            If StrAddRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            ''---Updating the log table
                            stradd = CType((dsModDl.Tables("TBLCONTROL").Rows(0).Item(0)), String)

                            ' An empty value leaves stradd empty, and ADDRESS is then set to that
                            ' empty string.
                            If stradd <> "" Then
                                dsModDl = objTDll.FnXMLToDS(stradd, "")
                                dsModDl.Tables(0).TableName = "ITEMDET"

                                ' Rows already saved are marked "U", so STATUS values I, U and D
                                ' become U, U and D in the copy.
                                For inti = 0 To dsModDl.Tables("ITEMDET").Rows.Count - 1
                                    If dsModDl.Tables("ITEMDET").Rows(inti).Item("STATUS") = "I" Then
                                        dsModDl.Tables("ITEMDET").Rows(inti).Item("STATUS") = "U"
                                    End If
                                Next

                                stradd = objTDll.FnXMLInAttrFrmt(dsModDl)
                            End If

                            ' ADDRESS in dsRtn now carries the status-adjusted copy, which goes
                            ' into the queued screen and into the reply.
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = stradd
                        End If

                            inti = 0
                            dsAppSch = New DataSet
                            ' Both grids are taken from ds, the dataset as received. The approval
                            ' stamps set above on dsRtn's grids are therefore replaced by the rows
                            ' as sent, with GrdRecStatus "NI" turned into "U".
                            crnxml = ds.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")

                            ' An empty grid in ds leaves the stamped grid of dsRtn in place; only
                            ' a non-empty one replaces it.
                            If crnxml <> "" Then
                                dsAppSch = objTDll.FnXMLToDS(crnxml, "")
                                If dsAppSch.Tables.Count > 0 Then
                                    If dsAppSch.Tables(0).Rows.Count > 0 Then

                                        ' There is no rename to ITEMDET here, so the received grid
                                        ' XML must already name its table ITEMDET.
                                        For inti = 0 To dsAppSch.Tables("ITEMDET").Rows.Count - 1
                                            ''---append New Grid row to Concurrent Grid row
                                            If dsAppSch.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "NI" Then
                                                dsAppSch.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "U"
                                            End If
                                        Next
                                        dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppSch)
                                    End If
                                End If

                            End If

                            inti = 0
                            dsAppfa = New DataSet
                            ' The member-types grid is read from ds with no empty check, and the
                            ' loop looks its table up by the name ITEMDET. The received grid XML
                            ' must therefore contain a table of that name.
                            crnxml = ds.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                            dsAppfa = objTDll.FnXMLToDS(crnxml, "")
                            For inti = 0 To dsAppfa.Tables("ITEMDET").Rows.Count - 1
                                ''---append New Grid row to Concurrent Grid row
                                If dsAppfa.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "NI" Then
                                    dsAppfa.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "U"
                                End If
                            Next
                            dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppfa)

                            ' Serialised after the grids and addresses are final, so the queued
                            ' screen holds the same data as the reply.
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)

                            ' The queued screen XML is the whole of dsRtn after these changes. It
                            ' is stored under ScrMVal with MemLName as its display text.
                            StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)

                            ' A failed queue insert marks the save as failed. StrRet now refers to
                            ' the array returned by the insert, and its slot 0 is overwritten by
                            ' the message step below.
                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                    End If

                    ' The draft deletion joins the same transaction, so the draft remains if the
                    ' customer save rolls back.
                    If strOPRTN = "GC" Then
                        ''----delete draft
                        StrRet = objdraft.FnDeleteDraft(strUnqID, strPKID)

                        ' A failed draft delete rolls back the whole save, including the customer
                        ' and its addresses.
                        If StrRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If

                    ' Fntask appends control instructions to dsRtn's TBLOMTASK before dsRtn is
                    ' serialised into the reply.
                    Fntask(dsRtn, "", "I")
                    ' The message is chosen before the commit: "-1" selects P020 or P006, and "0"
                    ' selects E001.
                    If StrCommitFld = "-1" Then

                        ' strapprove is a class field, set to "0" only in the auto-approval
                        ' branch. It selects message P020 over P006.
                        If strapprove = "0" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "PROCESS", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                            StrRet(0) = "-1"

                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "PROCESS", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                            StrRet(0) = "-1"

                        End If
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        ' "0" in slot 0 tells the caller that the save failed, and the E001
                        ' message is in the block returned in slot 1.
                        StrRet(0) = "0"

                    End If

                    ' After a successful save, FnChkApprv is asked again. With auto-approval the
                    ' unauth entry inserted above is updated, and if that update fails the whole save
                    ' is rolled back. Otherwise the transaction is committed.
                    If StrCommitFld = "-1" Then
                        ' The approval mode is read again inside the transaction, after all the
                        ' writes.
                        strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                        If strAppRet(0) = "0" Then
                            Dim StrRetauth(2) As String

                            StrRetauth = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                            If StrRetauth(0) <> "-1" Then

                                ' A failed queue update undoes every write of this save together.
                                objtxn.FuncRollbackTransaction(strUnqID)

                            Else
                                objtxn.FuncCommitTransaction(strUnqID)
                            End If

                        Else
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If
                        ' strtxnflag "N" tells the Finally block that the transaction is already
                        ' settled.
                        strtxnflag = "N"

                    Else

                        ' Any failed step undoes the customer, address and queue writes together,
                        ' since all of them ran in this one transaction.
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If


                ElseIf strOPRTN = "MC" Then
                    ''---Checksum validation checks
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption

                    ' For MC the checksum is recomputed from the edited name, DOB and gender.
                    ' FnChkSum is consulted only when the result differs from the stored CheckSum,
                    ' that is, when one of those fields changed.
                    If dsRtn.Tables("Cus_tCusMst").Rows(0).Item("CheckSum") <> Left(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("MemLName"), 2) _
                    & Right(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("MemLName")), 2) & Replace(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("DOB"), "-", "") _
                        & Left(dsRtn.Tables("Cus_tCusMst").Rows(0).Item("Gender"), 1) Then

                        strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        StrRet = objBL.FnChkSum(strUnqID, strXml, strCustId, AllowOverride)

                        If StrRet(0) = "0" Then
                            If AllowOverride Then

                                DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                                If DsSel.Tables.Count > 0 Then
                                    strchecksumcerssai = DsSel.Tables(0).Rows(0).Item("CheckSum")
                                    AutoNum = DsSel.Tables(0).Rows(0).Item("SNo") + 1

                                    dsRtn.Tables(0).Rows(0).Item("SNo") = AutoNum

                                End If

                            Else
                                ' Returned before the transaction begins, as in the NC path.
                                Return StrRet

                            End If
                        End If
                    End If

                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                    If strLclRet(0) = "0" Then
                        ' A key validation failure returns before any write is made.
                        Return strLclRet
                    End If

                    ' The approval mode is read before the transaction begins. "0" applies the
                    ' changes to the master at once; any other result routes them through the
                    ' unauth queue.
                    strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                    ' One transaction covers the master update, the address save and the queue
                    ' work for MC.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dTxnIsoLevelReadCommitted)

                    strtxnflag = "Y"

                    If strAppRet(0) = "0" Then
                        ' These two flags go to FuncCUS_sUPDCusMst: approve "Y" and send-to-edit
                        ' "N" on the auto-approved path.
                        strAppr = "Y"
                        strSendtoEdit = "N"

                        ' MC sets only the modification stamps; creation and approval stamps stay
                        ' as the screen sent them.
                        FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tCusMst")

                        SelectedItems = CStr(dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID"))

                        If (SelectedItems <> "") Then
                            ' LSTMODDT receives an empty value, which FnAssignToDS skips, so only
                            ' LSTMODBY is set on the charges here.
                            FnAssignToDS(dsRtn, "LSTMODDT", "", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LSTMODBY", "Auto", "CUS_tAcctCharges")
                        End If

                        ' The member-types grid gets the modification date and user on every row.
                        ' It is parsed without an empty check, so its XML must hold at least one
                        ' table.
                        optn1 = dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                        dsAppfa = objTDll.FnXMLToDS(optn1, "")
                        optn1 = objTDll.FnXMLInEltFrmt(dsAppfa)
                        dsAppfa = objTDll.FnXMLToDS(optn1, "")
                        dsAppfa.Tables(0).TableName = "ITEMDET"
                        For inti = 0 To dsAppfa.Tables(0).Rows.Count - 1
                            FnAssignToDS(dsAppfa, "LSTMODDT", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(dsAppfa, "LSTMODBY", strCrtdBy, "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppfa)

                        optn = dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")

                        ' The dependant grid is stamped only when its XML is non-empty and has
                        ' rows.
                        If optn <> "" Then
                            dsAppSch = objTDll.FnXMLToDS(optn, "")
                            If dsAppSch.Tables.Count > 0 Then
                                If dsAppSch.Tables(0).Rows.Count > 0 Then

                                    optn = objTDll.FnXMLInEltFrmt(dsAppSch)
                                    dsAppSch = objTDll.FnXMLToDS(optn, "")
                                    dsAppSch.Tables(0).TableName = "ITEMDET"
                                    For inti = 0 To dsAppSch.Tables(0).Rows.Count - 1
                                        FnAssignToDS(dsAppSch, "LSTMODDT", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(dsAppSch, "LSTMODBY", strCrtdBy, "ITEMDET")

                                    Next
                                    dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppSch)

                                End If
                            End If
                        End If

                        ' The last argument is empty here; the A path passes the screen caption
                        ' XML in the same slot.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strAppr, strSendtoEdit, strOPRTN, "")

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        ' The address XML is read by position again, and an empty value skips the
                        ' address save in this branch.
                        dsModDl = dsRtn.Copy
                        ' The address XML is read by position, so the address column must stay
                        ' first in TBLCONTROL.
                        strAddsXml = dsModDl.Tables("TBLCONTROL").Rows(0).Item(0)
                        If strAddsXml <> "" Then

                        dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")
                        strAddsXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")

                        ' ITEMDET is added to the fresh dsAdd created at the start of FnSetToDB.
                        dsAdd.Tables.Add("ITEMDET")

                        dradd = dsAdd.Tables("ITEMDET").NewRow
                        dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                        stradds = ""
                        ' ProcessCase is the PURPOSE written on every address of this customer.
                        ProcessCase = "CUS"
                        ' FnAssignAddsToDS fills ID and PURPOSE for NC, GC and A, but not for MC.
                        ' This branch therefore adds those columns itself and sets them to the
                        ' customer number and "CUS".
                        If Not dsAddRef.Tables(0).Columns.Contains("ID") Then
                            ' ID and PURPOSE are added to the source table before the loop, so the
                            ' ITEMDET copy gets them as well, because its columns are built from
                            ' the source columns.
                            dsAddRef.Tables(0).Columns.Add("ID")
                        End If

                        If Not dsAddRef.Tables(0).Columns.Contains("PURPOSE") Then
                            dsAddRef.Tables(0).Columns.Add("PURPOSE")
                        End If

                        For intRowNo = 0 To dsAddRef.Tables(0).Rows.Count - 1

                            For intCol = 0 To dsAddRef.Tables(0).Columns.Count - 1

                                If intRowNo = 0 Then
                                    dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intCol).ColumnName)
                                End If

                                If dsAddRef.Tables(0).Columns(intCol).ColumnName = "ID" Then
                                    ' ID takes the existing customer number, so every address
                                    ' saved here is tied to this customer whatever the screen
                                    ' sent.
                                    dsAdd.Tables("ITEMDET").Rows(0).Item(intCol) = strCustId
                                ElseIf dsAddRef.Tables(0).Columns(intCol).ColumnName = "PURPOSE" Then
                                    dsAdd.Tables("ITEMDET").Rows(0).Item(intCol) = ProcessCase
                                Else
                                    ' Every other column is copied from the address as it was
                                    ' sent.
                                    dsAdd.Tables("ITEMDET").Rows(0).Item(intCol) = dsAddRef.Tables(0).Rows(intRowNo).Item(intCol)
                                End If
                            Next

                            strAddsXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                            ' Passing MC stamps LSTMODBY and LSTMODDT, plus CRTDBY and CRTDDT, on
                            ' each address.
                            NewStrAdds = FnAssignAddsToDS("CUS", strCustId, "1", (strAddsXml), strCrtdDtTime, strCrtdBy, strOPRTN)
                            stradds = stradds + NewStrAdds
                        Next

                        stradds = Replace(stradds, "<NewDataSet>", "")
                        stradds = Replace(stradds, "</NewDataSet>", "")

                        stradds = "<NewDataSet>" + stradds + "</NewDataSet>"

                        ' All addresses are saved in one call with "Y" as the third argument.
                        StrAddRet = objadd.FuncSetToDB(strUnqID, stradds, "Y", "")
                        If StrAddRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        End If

                    Else
                        ' The branch below depends on the pending-entry lookup. A "0" result leads
                        ' to inserting a new unauth entry; any other result updates the existing
                        ' one.
                        StrUnRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                        ' The modification stamps go on the master row before either the insert or
                        ' the update below.
                        FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tCusMst")

                        SelectedItems = CStr(dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID"))

                        If (SelectedItems <> "") Then
                            FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tAcctCharges")
                        End If

                        If StrUnRet(0) = "0" Then
                            strApprUnAuth = "Y"
                            strSendtoEditUnAuth = "N"
                            ' strSendtoEditUnAuth ("N") goes into the slot where the other inserts
                            ' pass their approval flag.
                            strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strSendtoEditUnAuth, AllowOverride, strOPRTN)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            inti = 0
                            dsAppSch = New DataSet
                            ' CStr needs a string, so a DBNull grid value throws
                            ' InvalidCastException here.
                            strDetailXml = CStr(ds.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml"))

                            ' An empty grid in ds keeps the grid of dsRtn as it is.
                            If strDetailXml <> "" Then
                                dsAppSch = objTDll.FnXMLToDS(strDetailXml, "")
                                If dsAppSch.Tables.Count > 0 Then
                                    If dsAppSch.Tables(0).Rows.Count > 0 Then

                                        For inti = 0 To dsAppSch.Tables("ITEMDET").Rows.Count - 1
                                            ''---append New Grid row to Concurrent Grid row
                                            If dsAppSch.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "NI" Then
                                                dsAppSch.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "U"
                                            End If
                                        Next
                                        dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppSch)

                                    End If
                                End If

                            End If

                            inti = 0
                            dsAppfa = New DataSet
                            strXmlDtls = CStr(ds.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml"))
                            dsAppfa = objTDll.FnXMLToDS(strXmlDtls, "")
                            For inti = 0 To dsAppfa.Tables("ITEMDET").Rows.Count - 1
                                ''---append New Grid row to Concurrent Grid row
                                If dsAppfa.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "NI" Then
                                    dsAppfa.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "U"
                                End If
                            Next
                            dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppfa)

                            dsModDl = dsRtn.Copy
                            stradds = CType(dsModDl.Tables("TBLCONTROL").Rows(0).Item("Address"), String)
                            ' The ADDRESS XML is parsed and converted before the empty test, so
                            ' the test looks at the converted text.
                            dsAddRef = objTDll.FnXMLToDS(stradds, "")
                            strAddsXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                            If strAddsXml <> "" Then

                                dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")
                                ' The table is renamed so that the STATUS lookups below can name
                                ' it ITEMDET.
                                dsAddRef.Tables(0).TableName = "ITEMDET"

                                dsAdd.Tables.Add("ITEMDET")
                                stradds = ""
                                ' Each row is copied column by column, but only when its STATUS is
                                ' "I". An address with another STATUS writes nothing into the
                                ' reused row.
                                For intRowNo = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For intCol = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intRowNo = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intCol).ColumnName)
                                        End If
                                        ' Only addresses with STATUS "I" are sent. They are
                                        ' stamped as "NC", so FnAssignAddsToDS applies the
                                        ' new-record approval flags. The reused row is created on
                                        ' the first such address.
                                        If dsAddRef.Tables("ITEMDET").Rows(intRowNo).Item("STATUS") = "I" Then

                                            If dsAdd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsAdd.Tables("ITEMDET").Rows(0).Item(intCol) = dsAddRef.Tables(0).Rows(intRowNo).Item(intCol)

                                        End If
                                    Next

                                    ' The row exists only once an "I" address has been copied, so
                                    ' addresses before the first one add no fragment.
                                    If dsAdd.Tables("ITEMDET").Rows.Count > 0 Then
                                        strAddsXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                        ' "NC" is passed instead of MC, so FnAssignAddsToDS
                                        ' applies the approval flags, PURPOSE, ID and SUBID.
                                        NewStrAdds = FnAssignAddsToDS("CUS", strCustId, "1", (strAddsXml), strCrtdDtTime, strCrtdBy, "NC")
                                        stradds = stradds + NewStrAdds
                                    End If
                                Next
                                stradds = Replace(stradds, "<NewDataSet>", "")
                                stradds = Replace(stradds, "</NewDataSet>", "")

                                stradds = "<NewDataSet>" + stradds + "</NewDataSet>"

                                ' The combined new addresses are saved with "N" as the third
                                ' argument.
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradds, "N", "")

                                ' Once the addresses are sent, "I" becomes "U" in the copy queued
                                ' for approval.
                                For intRowNo = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddRef.Tables("ITEMDET").Rows(intRowNo).Item("STATUS") = "I" Then
                                        dsAddRef.Tables("ITEMDET").Rows(intRowNo).Item("STATUS") = "U"
                                    End If
                                Next

                                stradds = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address") = stradds

                                ' The status check comes after the ADDRESS rewrite, so the rewrite
                                ' happens even when the save failed; StrCommitFld then rolls the
                                ' save back.
                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If

                            ' Serialised after the address and grid changes, so the queued screen
                            ' matches them.
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)

                            StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)

                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        Else
                            strApprNo = "N"
                            ' On this path the master is inserted with "N" in the approval slot.
                            strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strApprNo, AllowOverride, strOPRTN)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            dsModDl = dsRtn.Copy
                            stradds = CType(dsModDl.Tables("TBLCONTROL").Rows(0).Item("Address"), String)
                            dsAddRef = objTDll.FnXMLToDS(stradds, "")
                            strAddsXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                            If strAddsXml <> "" Then

                                dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")
                                dsAddRef.Tables(0).TableName = "ITEMDET"

                                dsAdd.Tables.Add("ITEMDET")
                                stradds = ""
                                For intRowNo = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For intCol = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intRowNo = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intCol).ColumnName)
                                        End If
                                        If dsAddRef.Tables("ITEMDET").Rows(intRowNo).Item("STATUS") = "I" Then

                                            If dsAdd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsAdd.Tables("ITEMDET").Rows(0).Item(intCol) = dsAddRef.Tables(0).Rows(intRowNo).Item(intCol)

                                        End If
                                    Next

                                    If dsAdd.Tables("ITEMDET").Rows.Count > 0 Then
                                        strAddsXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                        NewStrAdds = FnAssignAddsToDS("CUS", strCustId, "1", (strAddsXml), strCrtdDtTime, strCrtdBy, "NC")
                                        stradds = stradds + NewStrAdds
                                    End If
                                Next
                                stradds = Replace(stradds, "<NewDataSet>", "")
                                stradds = Replace(stradds, "</NewDataSet>", "")

                                stradds = "<NewDataSet>" + stradds + "</NewDataSet>"

                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradds, "N", "")

                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                For intRowNo = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddRef.Tables("ITEMDET").Rows(intRowNo).Item("STATUS") = "I" Then
                                        dsAddRef.Tables("ITEMDET").Rows(intRowNo).Item("STATUS") = "U"
                                    End If
                                Next

                                stradds = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("Address") = stradds

                                ' The grid refresh and the queue update that follows sit inside
                                ' the address check, so they run only when the converted address
                                ' XML is not empty.
                                inti = 0
                                dsAppSch = New DataSet
                                strDetailXml = CStr(ds.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml"))

                                If strDetailXml <> "" Then
                                    dsAppSch = objTDll.FnXMLToDS(strDetailXml, "")
                                    If dsAppSch.Tables.Count > 0 Then
                                        If dsAppSch.Tables(0).Rows.Count > 0 Then

                                            For inti = 0 To dsAppSch.Tables("ITEMDET").Rows.Count - 1
                                                ''---append New Grid row to Concurrent Grid row
                                                If dsAppSch.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "NI" Then
                                                    dsAppSch.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "U"
                                                End If
                                            Next
                                            dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppSch)

                                        End If
                                    End If

                                End If

                                inti = 0
                                dsAppfa = New DataSet
                                strXmlDtls = CStr(ds.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml"))
                                dsAppfa = objTDll.FnXMLToDS(strXmlDtls, "")
                                For inti = 0 To dsAppfa.Tables("ITEMDET").Rows.Count - 1
                                    ''---append New Grid row to Concurrent Grid row
                                    If dsAppfa.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "NI" Then
                                        dsAppfa.Tables("ITEMDET").Rows(inti).Item("GrdRecStatus") = "U"
                                    End If
                                Next
                                dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppfa)

                                strScrChangXML = objTDll.FnDSToXML(dsRtn)

                                ' A pending entry already exists for this key, so it is updated
                                ' and not inserted.
                                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                                If StrRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If
                    End If

                    ''--check if commit has to be made permanent
                    If StrCommitFld = "-1" Then

                        ' MC reports P001 on success and E001 on failure.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                    If StrCommitFld = "-1" Then
                        ' The second FnChkApprv inside the transaction decides whether the queue
                        ' entry is updated before the commit.
                        strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)

                        If strAppRet(0) = "0" Then

                            Dim StrRetauth(2) As String

                            ' Serialised again so the update carries dsRtn as it stands after all
                            ' the MC changes.
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            StrRetauth = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                            If StrRetauth(0) <> "-1" Then

                                ' A failed queue update undoes all the MC writes.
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

                ' Draft saves form a separate If chain after NC, GC and MC. Each runs in its own
                ' transaction and stores the screen XML under ScrMVal.
                If strOPRTN = "NF" Then
                    ''------Draft
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dTxnIsoLevelReadCommitted)
                    ' NF and GF skip the checksum and key validation; the draft is saved as the
                    ' screen stands.
                    strtxnflag = "Y"
                    ' NF stores dsRtn, which carries the ScrMVal and MnuID set above. GF stores
                    ' ds, the dataset as received, against the draft key HDU_PK_ID.
                    strscreenxml = objTDll.FnDSToXML(dsRtn)
                    ' The draft is keyed by ScrMVal, which still holds the screen's own BrId and
                    ' CusID.
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)

                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrCommitFld = "-1" Then

                        ' Both draft saves report P005 on success.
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
                    ''------Draft
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dTxnIsoLevelReadCommitted)
                    strtxnflag = "Y"
                    ' GF stores the screen as received, without the ScrMVal and MnuID values set
                    ' on dsRtn.
                    strscreenxml = objTDll.FnDSToXML(ds)
                    ' The draft keyed by HDU_PK_ID is passed the new display text, screen XML,
                    ' user and time.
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

                ElseIf strOPRTN = "A" Then

                    ' For A, the key of the queued entry comes from HDU_PK_ID.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")
                    ' A single transaction covers FnApprove and every write that follows it in
                    ' this branch.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dTxnIsoLevelReadCommitted)
                    strtxnflag = "Y"
                    ' FnApprove receives the ScrMVal built from the screen's BrId and CusID, so
                    ' the screen must carry the key of the queued record.
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    ''---check if Authorised
                    If strAppRet(0) = "1" Then
                        ' "1" means the change is authorised: the queued screen is loaded, stamped
                        ' with the approval values and written to the master.
                        dsnew1 = New DataSet
                        ' strAppRet(1) holds one row. Column 0 is the queued screen XML; every
                        ' further column is an approval field whose value is copied onto the
                        ' master row, both grids and the addresses.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                        ' Column 0 of the approval row is itself screen XML, and it is parsed into
                        ' a second DataSet.
                        dsnew1 = objTDll.FnXMLToDS(CStr(dssupd.Tables(0).Rows(0).Item(0)), "")
                        dsnew = dsnew1.Copy

                        ''' update the master values
                        For intapp = 1 To dssupd.Tables(0).Columns.Count - 1
                            ' For an approval row with columns XML, APPROVE and LSTAPPRVDBY,
                            ' intapp runs from 1 to 2 and sets APPROVE and LSTAPPRVDBY on every
                            ' CUS_tCusMst row.
                            FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(intapp).ToString, dssupd.Tables(0).Rows(0).Item(intapp), "CUS_tCusMst")
                        Next

                        ' The dependant grid is stamped with the same approval columns when it is
                        ' non-empty and has rows.
                        crnxml = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                        If crnxml <> "" Then
                            dsAppSch = objTDll.FnXMLToDS(crnxml, "")
                            If dsAppSch.Tables.Count > 0 Then
                                If dsAppSch.Tables(0).Rows.Count > 0 Then

                                    crnxml = objTDll.FnXMLInEltFrmt(dsAppSch)
                                    dsAppSch = objTDll.FnXMLToDS(crnxml, "")
                                    dsAppSch.Tables(0).TableName = "ITEMDET"
                                    For intapp = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDSApp(dsAppSch, dssupd.Tables(0).Columns(intapp).ToString, dssupd.Tables(0).Rows(0).Item(intapp), "ITEMDET")
                                    Next
                                    dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppSch)
                                End If
                            End If
                        End If

                        ''''member description
                        crnxmlnew = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                        ' The member-types grid is stamped only when its XML is non-empty.
                        If crnxmlnew <> "" Then
                            dsAppfa = objTDll.FnXMLToDS(crnxmlnew, "")
                            crnxmlnew = objTDll.FnXMLInEltFrmt(dsAppfa)
                            dsAppfa = objTDll.FnXMLToDS(crnxmlnew, "")
                            dsAppfa.Tables(0).TableName = "ITEMDET"
                            For intapp = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(dsAppfa, dssupd.Tables(0).Columns(intapp).ToString, dssupd.Tables(0).Rows(0).Item(intapp), "ITEMDET")
                            Next
                            dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dsAppfa)
                        End If
                        ' objdal receives the schema before the update that follows.
                        objdal.ScrXmlSchema = _ScrXmlSchema

                        ' TxnDate and flag are the two flag values passed to the master update
                        ' below.
                        TxnDate = "N"
                        flag = "Y"

                        ' The customer number and AutoNum come from the screen, not from the
                        ' queued copy.
                        strCustId = dsRtn.Tables(0).Rows(0).Item("CusId")
                        AutoNo = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")

                        dsRetFreq = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")), "")
                        strConttype = dsRetFreq.Tables(0).Rows(0).Item("ConstType")
                        strscm = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")

                        If UCase(strscm) = "ASREP" Or UCase(strscm) = "ASINST" Then
                            strscm = "A"
                        ElseIf strscm = "BS" Then
                            strscm = "B"
                        Else
                            strscm = "N"
                        End If

                        msgValue = strCustId

                        If (strCustId.Trim <> msgValue.Trim) Then
                            dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = (msgValue.Trim)

                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam + "|" + StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & msgValue, "")
                        End If

                        ' ChargeID is read from the approved copy; when charges are present they
                        ' get the approver and the date.
                        SelectedItems = CStr(dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID"))

                        If (SelectedItems <> "") Then
                            FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If

                        ' TxnDate ("N") and flag ("Y") fill the two slots that MC fills with
                        ' strAppr and strSendtoEdit.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, TxnDate, flag, strOPRTN, _ScrXmlCaption)

                        ' The child approval check runs inside the same transaction and reads ds,
                        ' the screen as received. Any child error turns strLclRet(0) into "0" and
                        ' appends the messages to strLclRet(1).
                        FnChkChildApproval(strUnqID, ds, strLclRet)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' On failure the transaction is rolled back here. The reply is the
                        ' received screen with the collected messages, and strtxnflag is cleared
                        ' so that Finally does not roll back again.
                        If (StrCommitFld = "0") Then

                            ' The messages collected by the update and by the child check replace
                            ' the message block.
                            strerrmsg = strLclRet(1)

                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            ' This rollback undoes the writes made by FnApprove as well.
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            ' strLclRet goes back as the reply: slot 0 is the failing status and
                            ' slot 1 is the screen rebuilt with the messages.
                            Return strLclRet
                        End If

                        If strLclRet(0) = "-1" Then

                            ' The queued entry is removed only after the master update returned
                            ' "-1".
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If

                        ' Addresses are saved only once the master update and the queue delete
                        ' have both returned "-1".
                        If strLclRet(0) = "-1" Then
                            ' Addresses come from the approved copy, not from the screen.
                            dsModDl = dsnew.Copy
                            strAddsXml = CType(dsModDl.Tables("TBLCONTROL").Rows(0).Item(0), String)

                            If strAddsXml <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")
                                strAddsXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(strAddsXml, "")

                                dsAdd.Tables.Add("ITEMDET")

                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For intRowNo = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For intCol = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If intRowNo = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(intCol).ColumnName)
                                        End If
                                        ' Each source value is copied by position into the reused
                                        ' row.
                                        dsAdd.Tables("ITEMDET").Rows(0).Item(intCol) = dsAddRef.Tables(0).Rows(intRowNo).Item(intCol)
                                    Next
                                    ' The stamp columns are added on the first address only.
                                    ' Because dsAdd keeps one reused row and later passes
                                    ' overwrite only the address columns, every later address
                                    ' carries those stamp columns as well.
                                    If intRowNo = 0 Then
                                        ' FnAssignToDS skips empty approval values, so an empty
                                        ' column in the approval row leaves the matching address
                                        ' column as it was.
                                        For inti1 = 1 To dssupd.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(inti1).ToString, dssupd.Tables(0).Rows(0).Item(inti1), "ITEMDET")

                                        Next
                                    End If
                                    strAddsXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    ' Passing A makes FnAssignAddsToDS mark each address approved.
                                    NewStrAdds = FnAssignAddsToDS("CUS", strCustId, "1", (strAddsXml), strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd = stradd + NewStrAdds
                                Next
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")

                                stradd = "<NewDataSet>" + stradd + "</NewDataSet>"

                                ' This is the only address save whose last argument is "A".
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")

                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If

                        End If

                        ' P003 and E001 are the only messages chosen for the "1" status.
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                        ''--Not Authorized
                    ElseIf strAppRet(0) = "2" Then
                        ' StrCommitFld is not changed for "2", so whatever FnApprove wrote is
                        ' committed with message P014.
                        strMsgID = "P014"

                        '--Rejected
                    ElseIf strAppRet(0) = "3" Then
                        ' A rejected result rolls back whatever FnApprove wrote.
                        strMsgID = "P007"
                        StrCommitFld = "0"

                        '--Waiting for child approval
                    ElseIf strAppRet(0) = "4" Then
                        ' For "4", FnCheckChildApprvl gets the screen, and its result then goes
                        ' through FnChkChildApproval, which adds any child errors.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' A child failure rolls back and returns at once with the screen and the
                        ' messages.
                        If (StrCommitFld = "0") Then

                            strerrmsg = strLclRet(1)

                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrRet(0) = "0"

                            StrCommitFld = "0"
                            Return strLclRet
                        End If

                        If strLclRet(0) = "-1" Then

                            ' When the child checks pass, the queue entry is removed and V040 is
                            ' reported.
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            strMsgID = "V040"
                        End If

                    ElseIf strAppRet(0) = "5" Then
                        ' This result is also rolled back.
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If

                    ' Message P003 is shown on success and E001 when any step failed.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        ' The message text is read for the chosen code in the user's language.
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
                ElseIf strOPRTN = "R" Then
                    '''--Begin Tran
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dTxnIsoLevelReadCommitted)
                    strtxnflag = "Y"
                    ' FnReject runs inside the transaction, so a later failure of the master
                    ' update undoes it.
                    strRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    ' When FnReject returns "-1", the master is updated with "R" and "N" in the
                    ' two flag slots that MC fills with its approve and send-to-edit flags.
                    If strRejRet(0) = "-1" Then
                        ApprRej = "R"
                        strReqstStatus = "N"

                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, ApprRej, strReqstStatus, strOPRTN, "")
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrCommitFld = "-1" Then

                            ' R reports P004 on success.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P004", "Process", objTDll.FNReadResource("P004", strlang, "MSG"), "")
                            StrRet(0) = "-1"

                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrRet(0) = "0"

                        End If
                    Else
                        ' A failure from FnReject skips the master update and ends in a rollback.
                        StrCommitFld = "0"
                        ' The failing status from FnReject is returned unchanged in slot 0.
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
                ' Every branch that reaches this line, and any tag matched by none of them,
                ' replies with dsRtn and the collected messages. The approved copy built in the A
                ' branch is not returned.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                ' A transaction still flagged as open here means an exception escaped between
                ' begin and settle. It is rolled back before the connection closes.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                ' The connection is closed on every exit, including the early returns and rethrown
                ' exceptions.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''''---check child approval
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Dim dsChkChildAppr As DataSet
            Dim LoopIndx2 As Integer
            Dim strAcctId As String
            Dim strAppDate As String
            Dim RetChkChildApproval() As String
            Dim strErrParam As String

            Try
                RetChkChildApproval = New String(2) {}

                ' The business date from the ev values is the date the child check is made for.
                strAppDate = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' This reads the dataset passed in. Both callers in FnSetToDB pass the received
                ' screen, not the approved copy.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")

                ' PrdID and AcctID come from the share-account row. StrBrId and strPrdId are class
                ' fields, so this call overwrites their values.
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strAcctId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
                ' Slot 0 "0" means the check found child problems, with one row per problem in
                ' slot 1.
                RetChkChildApproval = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctId, strAppDate)

                ' When the caller has already failed, its messages start the block, so child
                ' errors are added after them.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If

                dsChkChildAppr = New DataSet

                If RetChkChildApproval(0) = "0" Then
                    dsChkChildAppr = objTDll.FnXMLToDS(RetChkChildApproval(1), "")

                    ' For two problem rows, two ERROR messages are appended in order, and
                    ' strLclRet ends with "0" and the full block. With no rows, strLclRet is left
                    ' as the caller passed it.
                    For LoopIndx2 = 0 To dsChkChildAppr.Tables(0).Rows.Count - 1
                        strLclRet(0) = RetChkChildApproval(0)
                        ' The message text is read by ERRORNO, and the row's VALUE is filled into
                        ' it.
                        strerrmsg1 = objTDll.FNReadResource(CStr(dsChkChildAppr.Tables(0).Rows(LoopIndx2).Item("ERRORNO")), strlang, "MSG")
                        strErrParam = clsXMLMessage.FnAssgnMsgParam(CStr(dsChkChildAppr.Tables(0).Rows(LoopIndx2).Item("VALUE")), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(dsChkChildAppr.Tables(0).Rows(LoopIndx2).Item("ERRORNO")), "ERROR", strErrParam, "")
                        strLclRet(1) = strerrmsg
                    Next

                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''''---FnFetchFrmDB
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim tbl As DataTable
            Dim strConstType As String
            Dim dsAddr As DataSet
            Dim strAddDtl() As String
            Dim dscon As DataSet
            ' Loads the screen for the fetch operations. M loads a queued or master record for
            ' editing, N prepares a new record, G a draft, U a queued entry, H a history record
            ' and V a read-only view. The paths that reach the end serialise dsRtn with the
            ' messages.
            Try
                ''--Fetch detail''
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                StrBrId = dsRtn.Tables(0).Rows(0).Item("BrId")
                strCusId = dsRtn.Tables(0).Rows(0).Item("CusID")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("CusID")
                strTblName = dsRtn.Tables(0).TableName
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

                ' AcctCyID is set before the share-account table may be replaced below. A
                ' replacement from the master or history brings its own value.
                dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctCyID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")

                ' No transaction is begun, because the fetch only reads.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                If strOPRTN = "M" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' M validates the key on dsRtn before any lookup.
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                    ' A failed key validation answers "1" here, whereas N and V answer "0".
                    If Ret(0) = "0" Then
                        ' strLclRet is the class field, so Ret(1) is copied into it, and strLclRet
                        ' becomes the reply.
                        strLclRet(1) = Ret(1)
                        strLclRet(0) = "1"
                        Return strLclRet
                    ElseIf Ret(0) = "-1" Then
                        ''--check If record has to be added
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                        ' "0" from FnChkExists means the record was not found; M then returns "1"
                        ' with its message.
                        If strLclRet(0) = "0" Then
                            strLclRet(1) = strLclRet(1)
                            strLclRet(0) = "1"
                            Return strLclRet
                        ElseIf strLclRet(0) = "-1" Then
                            Dim ds1 As New DataSet
                            ''''---Chk For Auth
                            strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                            ' A "6" from FnFetchFrmUnAuth only adds message P010 and loads
                            ' nothing. Any other non-"0" result is treated as a pending entry,
                            ' whose screen XML (row 0, column 0) replaces dsRtn. A "0" loads the
                            ' approved master record.
                            If strLclRet(0) = "6" Then
                                ' The resource text of P010 is appended, and dsRtn is left as
                                ' parsed.
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")

                            ElseIf strLclRet(0) <> "0" Then
                                dsreturn = objTDll.FnXMLToDS(strLclRet(1), "")
                                ' Replacing dsRtn drops the ScrMVal, MnuID and AcctCyID values set
                                ' above; the queued XML supplies its own.
                                dsRtn = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0).Item(0), "") ''---Screen xml
                                ' "N","N" is passed for queued loads here and in U; master loads
                                ' in M, H and V pass "Y","N".
                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                Dim dsAcc As New DataSet
                                ' The record status comes from the master even when the screen
                                ' came from the queue.
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                If StrRetLcl(0) = "-1" Then
                                    dsAcc = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAcc.Tables(0).Rows(0).Item("SendToEdit")))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAcc.Tables(0).Rows(0).Item("LstModBy")))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAcc.Tables(0).Rows(0).Item("LstModDt")))
                                    ' This pending-entry path is the only one that also sets
                                    ' evRecAcctStatus.
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecAcctStatus", CStr(dsAcc.Tables(0).Rows(0).Item("AcctStat")))
                                End If
                                StrRet(0) = "-1"

                                ' FntaskMember must run before Fntask, because it rebuilds
                                ' TBLOMTASK from scratch.
                                If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                                    FntaskMember(dsRtn, "Mem", "")
                                ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                                    FntaskMember(dsRtn, "NonMem", "")
                                End If

                                Fntask(dsRtn, "", "I")

                            Else
                                ' Master data replaces the template tables whole. Each table is
                                ' swapped only when the master returned rows, except the dependant
                                ' grid, which is loaded whenever its table is present.
                                DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelCusDetl(strUnqID, StrBrId, strCusId), "")
                                ''get the values from basedt'
                                If DsSel.Tables.Contains("CUS_tCusMst") Then
                                    ' Zero rows in the master table leave the template as parsed.
                                    If DsSel.Tables("CUS_tCusMst").Rows.Count > 0 Then
                                        ' Tables(0) of DsSel is taken as CUS_tCusMst.
                                        tbl = DsSel.Tables(0).Copy
                                        ' A DataTable can belong to only one DataSet, so a copy is
                                        ' added after the template table is removed.
                                        dsRtn.Tables.Remove("CUS_tCusMst")
                                        dsRtn.Tables.Add(tbl)

                                        If DsSel.Tables.Contains("CUS_tShrAcctMst") Then
                                            If DsSel.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                                                tbl = DsSel.Tables("CUS_tShrAcctMst").Copy
                                                dsRtn.Tables.Remove("CUS_tShrAcctMst")
                                                dsRtn.Tables.Add(tbl)
                                                ' ShrType follows the loaded share account.
                                                dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = DsSel.Tables("TBLCONTROL").Rows(0).Item("ShrType")
                                            End If
                                        End If

                                        ''---for dependant detail
                                        If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                                            tbl = DsSel.Tables("CUS_tDependentDetl").Copy
                                            ' dsnew is a class field, and the dependant table is
                                            ' renamed through Tables(0), so it must be the first
                                            ' table in dsnew.
                                            dsnew = New DataSet
                                            dsnew.Tables.Add(tbl)
                                            dsnew.Tables(0).TableName = "ITEMDET"
                                            ' The dependant rows go into the grid field in
                                            ' attribute form.
                                            dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew)
                                        End If

                                        ''---MemTypes Grid
                                        dss = New DataSet
                                        dss = New DataSet
                                        ' When the master returns no submitted-ID table, the grid
                                        ' is serialised from an empty DataSet.
                                        If DsSel.Tables.Contains("CUS_tMemSubmittedId") Then
                                            tbl = DsSel.Tables("CUS_tMemSubmittedId").Copy
                                            dss.Tables.Add(tbl)
                                            dss.Tables(0).TableName = "ITEMDET"
                                        End If
                                        dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                                        ''---
                                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = DsSel.Tables("TBLCONTROL").Rows(0).Item("Constype")
                                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum") = DsSel.Tables("TBLCONTROL").Rows(0).Item("Autonum")
                                        dsAddr = New DataSet
                                        ' Addresses are fetched by customer number with purpose
                                        ' CUS. A status other than "-1" leaves ADDRESS as sent.
                                        strAddDtl = objadd.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                                        If strAddDtl(0) = "-1" Then
                                            dsAddr = New DataSet
                                            dsAddr = objTDll.FnXMLToDS(strAddDtl(1), "")
                                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAddr)
                                        End If
                                        ''''''--Get Charges Details
                                        If DsSel.Tables.Contains("CUS_tAcctCharges") Then
                                            ' Charges replace the template only when rows came
                                            ' back.
                                            If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                                tbl = DsSel.Tables("CUS_tAcctCharges").Copy
                                                dsRtn.Tables.Remove("CUS_tAcctCharges")
                                                dsRtn.Tables.Add(tbl)
                                            End If
                                        End If

                                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")

                                        ''--Get Acct Status'
                                        Dim dsAcc As New DataSet
                                        StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                        If StrRetLcl(0) = "-1" Then
                                            dsAcc = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAcc.Tables(0).Rows(0).Item("SendToEdit")))
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAcc.Tables(0).Rows(0).Item("LstModBy")))
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAcc.Tables(0).Rows(0).Item("LstModDt")))
                                        End If
                                        StrRet(0) = "-1"

                                        If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                                            ' "AM" keeps the member fields editable. Fntask then
                                            ' appends a second TXTPrdID row with READONLY "y".
                                            FntaskMember(dsRtn, "Mem", "AM")
                                        ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                                            FntaskMember(dsRtn, "NonMem", "")
                                        End If

                                        Fntask(dsRtn, "AM", "I")

                                    End If
                                Else
                                    ' V017 is returned when the master result has no CUS_tCusMst
                                    ' table.
                                    StrRet(0) = "0"
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")

                                End If

                            End If

                        End If

                        ''' -- get the description
                        RetDesc = objdal.FnGetDescFld(strUnqID, StrBrId, strCusId)

                        ' This runs after any of the three M loads. BrName and CustomerName are
                        ' renamed to DBrId and DCusId and copied into the master row, and the
                        ' columns are added when missing.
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

                            dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tCusMst").Rows(0).Item("DBrId")
                            dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DCusId") = dsDesc.Tables("CUS_tCusMst").Rows(0).Item("DCusId")
                        End If
                    End If

                ElseIf strOPRTN = "N" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                    If Ret(0) = "0" Then
                        StrRet(0) = "0"
                        StrRet(1) = Ret(1)
                        Return StrRet
                    ElseIf Ret(0) = "-1" Then
                        ' Unlike FnSetAutoNum, FnGetAutoNum does not call SetNextValue. On NC and
                        ' GC, FnSetToDB replaces the "0" CusID with a number from FnSetAutoNum.
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum") = FnGetAutoNum(strUnqID, "Cus", "")
                        dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID") = "0"
                    End If

                    ' For a new record only the branch name is looked up, and it is stored as
                    ' DBrId.
                    RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                    If RetDesc(0) = "-1" Then
                        dsDesc = objTDll.FnXMLToDS(RetDesc(1), "")
                        dsDesc.Tables(0).TableName = "CUS_tCusMst"
                        dsDesc.Tables("CUS_tCusMst").Columns("BrName").ColumnName = "DBrId"
                        If Not dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") Then
                            dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                        End If
                        dsRtn.Tables("CUS_tCusMst").Rows(0).Item("DBrId") = dsDesc.Tables("CUS_tCusMst").Rows(0).Item("DBrId")
                    End If
                    StrRet(0) = "-1"

                ElseIf strOPRTN = "G" Then
                    ''---check draft
                    strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)
                    ' The draft XML is parsed; its first table must exist for the row count test.
                    dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")
                    If dsdraft.Tables(0).Rows.Count > 0 Then
                        ' Row 0, column 0 holds the stored screen XML, which replaces dsRtn.
                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0).Item(0), "")
                        dsRtn = dsdraft.Copy
                        ' The key used for the lookup is written back into the loaded screen, so
                        ' later GF and GC saves address this draft.
                        dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID
                        ' "Individual" maps to "I"; any other value, including an empty one, maps
                        ' to "O".
                        If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If

                        If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                            FntaskMember(dsRtn, "Mem", "")
                        ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If

                        ' The G tag is not U, H or AM, so Fntask lays out editable controls.
                        Fntask(dsRtn, strOPRTN, strConstType)

                        StrRet(0) = "-1"

                    End If

                ElseIf strOPRTN = "U" Then
                    ' Loads the queued screen by its key; the first cell of the first table is the
                    ' screen XML.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)
                    ' The first cell of the queued entry is the screen XML.
                    dss = objTDll.FnXMLToDS(strLclRet(1), "")
                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0).Item(0), "")

                    dsRtn.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID") = strPKID

                    If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                        strConstType = "I"
                    Else
                        strConstType = "O"
                    End If

                    If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                        ' For members, U gives the read-only member layout; non-members are hidden
                        ' either way.
                        FntaskMember(dsRtn, "Mem", strOPRTN)
                    ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If

                    ' Inside Fntask, U is turned into ReadOnly.
                    Fntask(dsRtn, strOPRTN, strConstType)
                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    Dim dsAcc As New DataSet
                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                    If StrRetLcl(0) = "-1" Then
                        dsAcc = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(dsAcc.Tables(0).Rows(0).Item("SendToEdit")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(dsAcc.Tables(0).Rows(0).Item("LstModBy")))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(dsAcc.Tables(0).Rows(0).Item("LstModDt")))
                    End If
                    StrRet(0) = "-1"

                ElseIf strOPRTN = "H" Then
                    ''--get the Hist XMl
                    DsSel = objdal.FuncSAM_sSelCust_H(strUnqID, strPKID)
                    ''get the values from basedt'
                    If DsSel.Tables(0).TableName = "CUS_tCusMst" Then
                        Dim dsGrd As DataSet
                        Dim dsnew As New DataSet
                        dsGrd = New DataSet

                        ' The history result must include CUS_tShrAcctMst and CUS_tMemSubmittedId,
                        ' because both are taken without a Contains check.
                        tbl = DsSel.Tables(0).Copy
                        dsRtn.Tables.Remove("CUS_tCusMst")
                        dsRtn.Tables.Add(tbl)

                        tbl = DsSel.Tables("CUS_tShrAcctMst").Copy
                        dsRtn.Tables.Remove("CUS_tShrAcctMst")
                        dsRtn.Tables.Add(tbl)

                        ''---for dependant detail
                        If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                            tbl = DsSel.Tables("CUS_tDependentDetl").Copy
                            dsnew.Tables.Add(tbl)
                            dsnew.Tables(0).TableName = "ITEMDET"
                            dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew)
                        End If

                        dss = New DataSet
                        tbl = DsSel.Tables("CUS_tMemSubmittedId").Copy
                        dss.Tables.Add(tbl)
                        dss.Tables(0).TableName = "ITEMDET"
                        dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                        dsAddr = New DataSet
                        ' Addresses are read from the current address store by customer number,
                        ' not from history.
                        strAddDtl = objadd.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                        If strAddDtl(0) = "-1" Then
                            dsAddr = New DataSet
                            dsAddr = objTDll.FnXMLToDS(strAddDtl(1), "")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAddr)
                        End If
                        ''''''--Get Charges Details
                        If DsSel.Tables.Contains("CUS_tAcctCharges") Then
                            If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                tbl = DsSel.Tables("CUS_tAcctCharges").Copy
                                dsRtn.Tables.Remove("CUS_tAcctCharges")
                                dsRtn.Tables.Add(tbl)
                            End If
                        End If

                        ''----get Cons Type
                        dscon = New DataSet
                        ' The constitution type is looked up from ConstCode, and row 0 of the
                        ' result must exist.
                        strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, CType(dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode"), String))
                        dscon = objTDll.FnXMLToDS(strLclRet(1), "")

                        If dscon.Tables(0).Rows(0).Item("ConstType") = "Individual" Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If

                        If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                            FntaskMember(dsRtn, "Mem", strOPRTN)
                        ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If

                        Fntask(dsRtn, strOPRTN, strConstType)

                        ''---Get Acct Status'
                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")

                        Dim ds1 As New DataSet
                        StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                        If StrRetLcl(0) = "-1" Then
                            ds1 = objTDll.FnXMLToDS(StrRetLcl(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(ds1.Tables(0).Rows(0).Item("SendToEdit")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(ds1.Tables(0).Rows(0).Item("LstModBy")))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(ds1.Tables(0).Rows(0).Item("LstModDt")))
                        End If
                        StrRet(0) = "-1"
                    End If

                ElseIf strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' V validates the key against ds, the dataset as received, and checks
                    ' existence against dsRtn.
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))

                    If Ret(0) = "0" Then
                        StrRet(0) = Ret(0)
                        StrRet(1) = Ret(1)
                        Return StrRet
                    ElseIf Ret(0) = "-1" Then
                        ''--check If record has to be added
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        ' A missing record answers "1", with the message from FnChkExists.
                        If strLclRet(0) = "0" Then

                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet

                        End If

                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelCusDetl(strUnqID, StrBrId, strCusId), "")
                        ''get the values from basedt'
                        If DsSel.Tables.Contains("CUS_tCusMst") Then
                            ' A CUS_tCusMst table with zero rows returns with nothing loaded and
                            ' no message.
                            If DsSel.Tables("CUS_tCusMst").Rows.Count > 0 Then
                                tbl = DsSel.Tables(0).Copy
                                dsRtn.Tables.Remove("CUS_tCusMst")
                                dsRtn.Tables.Add(tbl)

                                If DsSel.Tables.Contains("CUS_tShrAcctMst") Then
                                    If DsSel.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                                        tbl = DsSel.Tables("CUS_tShrAcctMst").Copy
                                        dsRtn.Tables.Remove("CUS_tShrAcctMst")
                                        dsRtn.Tables.Add(tbl)
                                    End If
                                End If

                                ''---for dependant detail
                                If DsSel.Tables.Contains("CUS_tDependentDetl") Then
                                    tbl = DsSel.Tables("CUS_tDependentDetl").Copy
                                    dsnew = New DataSet
                                    dsnew.Tables.Add(tbl)
                                    dsnew.Tables(0).TableName = "ITEMDET"
                                    dsRtn.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew)
                                End If

                                ' The submitted-ID table is taken without a Contains check, so the
                                ' view result must include it.
                                tbl = DsSel.Tables("CUS_tMemSubmittedId").Copy
                                dss = New DataSet
                                dss.Tables.Add(tbl)
                                dss.Tables(0).TableName = "ITEMDET"
                                dsRtn.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                                ''''''--Get Charges Details
                                If DsSel.Tables.Contains("CUS_tAcctCharges") Then
                                    If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                        tbl = DsSel.Tables("CUS_tAcctCharges").Copy
                                        dsRtn.Tables.Remove("CUS_tAcctCharges")
                                        dsRtn.Tables.Add(tbl)
                                    End If
                                End If

                                dsAddr = New DataSet

                                ' V reads addresses with FuncViewAddDetail, where M and H use
                                ' FuncFetchAddDetail.
                                strAddDtl = objadd.FuncViewAddDetail(strUnqID, strCusId, "CUS", "")
                                If strAddDtl(0) = "-1" Then
                                    dsAddr = New DataSet
                                    dsAddr = objTDll.FnXMLToDS(strAddDtl(1), "")
                                    dsRtn.Tables("TBLCONTROL").Rows(0).Item("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAddr)
                                End If

                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                Dim ds1 As New DataSet
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                If StrRetLcl(0) = "-1" Then
                                    ds1 = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", CStr(ds1.Tables(0).Rows(0).Item("SendToEdit")))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", CStr(ds1.Tables(0).Rows(0).Item("LstModBy")))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", CStr(ds1.Tables(0).Rows(0).Item("LstModDt")))
                                End If
                                StrRet(0) = "-1"

                            End If
                        Else
                            ' P019 is returned when the master lookup brings back no CUS_tCusMst
                            ' table.
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                        End If

                    End If

                End If

                ' Every branch that reaches this point returns with evTaskName set to
                ' "ChkLstBoxLoad".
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
        ''' Deletes a customer inside one transaction. Queued unauth entries are removed first, then
        ''' the master. Slot 0 is "-1" on success and "0" otherwise; slot 1 is the screen XML with
        ''' its messages.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()

            Dim RecExists As Boolean
            Dim DsSel_int As DataSet
            Dim OutRet(2), StrRet(2) As String
            Dim Errorstring, VldStr As String
            Dim strdelCust As String

            Try
                ' Every status holder starts at "-1"; StrCommitFld is reset because it is a class
                ' field.
                OutRet(0) = "-1"
                StrRet(0) = "-1"
                DsSel_int = New DataSet
                strdelCust = "-1"
                StrCommitFld = "-1"

                FnAssgnEvToStr(strXml, ColnEntVar, ds)

                ' The key values come from the screen's first table.
                StrBrId = ds.Tables(0).Rows(0).Item("BrId")
                strCusId = ds.Tables(0).Rows(0).Item("CusID")

                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0).Item("HDU_PK_ID")

                strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
                strTblName = ds.Tables(0).TableName
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                ' The dataset as it stands after the second parse is what FnDelCusMst receives as
                ' strXml.
                strXml = objTDll.FnDSToXML(ds)

                ' The child check and the deletes run in one ReadCommitted transaction.
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.dTxnIsoLevelReadCommitted)
                ' RecExists marks the transaction as open, so that Finally rolls it back if an
                ' exception escapes.
                RecExists = True

                ' A "-1" from FnCusMstAppChk sends the delete through the child-record check
                ' first. Any other result goes straight to removing queued entries and the master.
                strdelCust = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)

                If strdelCust = "-1" Then
                    ' Child records that are found block the delete, and each one becomes a
                    ' message.
                    OutRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)

                    If OutRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' Each child record found is reported as a VALIDATION message with its VALUE
                    ' as the parameter. StrCommitFld is "0", so nothing is deleted.
                    If OutRet(0) <> "-1" Then
                        DsSel_int = objTDll.FnXMLToDS(OutRet(1), "")
                        For IntVald = 0 To DsSel_int.Tables(0).Rows.Count - 1
                            Errorstring = objTDll.FNReadResource(CStr(DsSel_int.Tables(0).Rows(IntVald).Item("ERRORNO")), strlang, "MSG")
                            VldStr = clsXMLMessage.FnAssgnMsgParam(CStr(DsSel_int.Tables(0).Rows(IntVald).Item("VALUE")), Errorstring)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, CStr(DsSel_int.Tables(0).Rows(IntVald).Item("ERRORNO")), "VALIDATION", VldStr, "")
                            ' Slot 0 becomes "0" and slot 1 the rebuilt screen for each record;
                            ' with no rows both keep the values from FnCusChkChildexist.
                            OutRet(0) = "0"
                            OutRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next
                    Else

                        ' Queued entries go before the master record. If their removal fails,
                        ' OutRet(0) is "1" and the transaction is rolled back.
                        OutRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                        If OutRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If OutRet(0) = "-1" Then

                            ' The master delete gets the screen XML and the operation tag along
                            ' with the keys.
                            OutRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If OutRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            If OutRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                OutRet(0) = "-1"
                                OutRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                ' On failure, the delete's own message XML becomes the block.
                                strerrmsg = OutRet(1)
                                OutRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If

                        Else

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            OutRet(0) = "1"
                            OutRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    End If

                Else

                    ' Without the child check, the queued entries and the master are removed
                    ' directly.
                    OutRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If OutRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If OutRet(0) = "-1" Then

                        OutRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                        If OutRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If OutRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            OutRet(0) = "-1"
                            OutRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = OutRet(1)
                            OutRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else

                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        OutRet(0) = "1"
                        OutRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If

                End If

                ' The commit decision rests only on StrCommitFld; the status in OutRet is not
                ' consulted.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    RecExists = False
                    StrRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    RecExists = False
                    StrRet(0) = "0"
                End If

                ' Slot 1 is whatever reply OutRet carried, so its messages describe either
                ' outcome.
                StrRet(1) = OutRet(1)
                Return StrRet

            Catch
                Throw
            Finally
                If RecExists Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Dim strList As String
            ' Returns the list items for a purpose as XML. Only LCharge passes a criterion, the
            ' share account's PrdID, and the connection is closed on every exit.
            Try
                Dim CriteriaCol As New Collection
                Dim CriteriaVal As New Collection

                Dim dsList As New DataSet

                ''---Assign the Event Variables''
                FnAssgnEvToStr(strxml, ColnEntVar, ds)

                ''---open connection''
                objtxn.FuncCreateConnection(strUnqID, strconn)

                ' For LCharge, PrdID selects the charges; a missing row or a DBNull value becomes
                ' "Manual".
                If strPurpose = "LCharge" Then

                    If (ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID")) Then

                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                            If IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                                strPrdId = "Manual"
                            Else
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If
                    ' Purposes other than "LCharge" pass empty criteria collections.
                    CriteriaCol.Add("@P_PrdID")
                    ' Values and names are added in matching order, so the first value pairs with
                    ' @P_PrdID.
                    CriteriaVal.Add(strPrdId)
                End If

                ObjWELNONO.FuncInitComp()

                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, CriteriaVal, CriteriaCol)
                strList = objTDll.FnDSToXML(DsObj)

                Return strList

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)

            End Try
        End Function

        ''CallFrmUI Event''
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, _
                                                  ByVal ctrlname As String, _
                                                  ByVal Eventname As String, _
                                                  Optional ByVal AllowOverride As Boolean = False)

            Dim dscon, dsPrd As DataSet

            ' Handles a field event from the screen. ctrlname decides whether the constitution,
            ' the customer type or the product is looked up, and the reply is the rebuilt screen
            ' with the new control layout.
            Try
                Dim StrExsts(2) As String
                dscon = New DataSet
                ' strLclRet is a class field. It starts at "-1", so an event from any other
                ' control reports success.
                strLclRet(0) = "-1"

                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")

                Dim strConstCode As Object
                strConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")

                ''---open connection''
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                Dim strConstType, Com, Com1 As String

                ' An empty ConstCode skips the lookup and leaves the control states as they were
                ' sent.
                If strConstCode <> "" And ctrlname = "TXTConstCode" Then
                    '''''for finding ConstType for OnBlur ConstCode Textbox
                    strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, CType(strConstCode, String))
                    ' "-1" means the constitution is valid.
                    If (strLclRet(0)) = "-1" Then
                        dscon = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Individual selects the individual layout "I"; any other type selects
                        ' "O".
                        If (dscon.Tables(0).Rows(0).Item("ConstType") = "Individual") Then
                            strConstType = "I"
                        Else
                            strConstType = "O"
                        End If
                        ' ConstypeHdn keeps the type for later; the G and U fetches and the
                        ' product event read it to choose the layout.
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dscon.Tables(0).Rows(0).Item("ConstType")

                        If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                            FntaskMember(dsRtn, "Mem", "")
                        ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                            FntaskMember(dsRtn, "NonMem", "")
                        End If

                        Fntask(dsRtn, "", strConstType)
                    Else
                        ' An invalid code adds V002 with the ConstCode caption and sets the status
                        ' to "0".
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        Com = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", Com, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If

                End If

                If (ctrlname = "CBOCustomerType") Then

                    If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                        FntaskMember(dsRtn, "Mem", "")
                    ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                        FntaskMember(dsRtn, "NonMem", "")
                    End If

                    ' This branch rebuilds the control states with strCons "I", whatever the
                    ' constitution.
                    Fntask(dsRtn, "", "I")
                End If

                ' An empty PrdID skips the product lookup.
                If (strPrdId <> "") And (ctrlname = "TXTPrdID") Then
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                    If (strLclRet(0)) = "-1" Then
                        dsPrd = New DataSet

                        ' HasRepatriate feeds WhetherRepatriate before FntaskMember reads it, so
                        ' the repatriation fields follow the product.
                        dsPrd = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, CType(dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID"), String)), "")

                        If dsPrd.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = dsPrd.Tables(0).Rows(0).Item("HasRepatriate")

                            ' ShrType takes the product's short description.
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = dsPrd.Tables(0).Rows(0).Item("PrdShrtDesc")
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                strConstType = "I"
                            Else
                                strConstType = "O"
                            End If

                            If (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member") Then
                                FntaskMember(dsRtn, "Mem", "")
                            ElseIf (dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member") Then
                                FntaskMember(dsRtn, "NonMem", "")
                            End If

                            Fntask(dsRtn, "", strConstType)

                        End If

                        ''fetch the charges of the product
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)

                        ' This compares a string with an integer, so the status is converted to a
                        ' number. Non-numeric text would throw InvalidCastException.
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            ' ChargeId is cleared first, so the joined IDs replace the earlier
                            ' list.
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""

                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1

                                ' IDs are joined with "|" between them and none after the last:
                                ' rows C1, C2 and C3 give "C1|C2|C3". They replace whatever
                                ' ChargeId held before.
                                If (((dsChrgTmp.Tables(0).Rows.Count - 1) = inti) Or (dsChrgTmp.Tables(0).Rows.Count = 1)) Then
                                    ' With a single row the Count = 1 test is true at once, so one
                                    ' ID is written without a separator.
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                                End If

                            Next

                        End If

                        ' A valid product reports "-1" whatever the charge fetch returned.
                        strLclRet(0) = "-1"

                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        Com1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", Com1, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If

                End If

                ' Slot 1 is replaced by the screen XML, which carries any V002 message added
                ' above.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return strLclRet

            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try

        End Function

        ''---used to enable disable all controls 
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Dim blnSet As Boolean
            ' Appends one TBLOMTASK row per control for the constitution-dependent fields. strmode
            ' U or H gives read-only rows, AM adds a TXTPrdID row first, and strCons "I" keeps the
            ' individual fields visible.
            Try
                blnSet = False
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                ' TXTPrdID is written enabled, visible and read-only, ahead of the other rows.
                If strmode = "AM" Then
                    FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                End If

                ' Every other mode, including the empty one and G, gets the editable rows.
                If strmode <> "ReadOnly" Then
                    If strCons = "I" Then
                        ' Individual, editable: enabled and visible, READONLY "n".
                        FnTaskGroup(ds, "CBOEducation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOOccupation", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOProffession", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOEmployedIn", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        ' For example, this call appends CTLID CBOGrade with ENABLE y, VISIBLE y,
                        ' READONLY n, ROWHIDE n, CLEARCTL n and an empty FOCUSTOCTRL.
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
                        ' Other constitutions: disabled, hidden, and the row hidden.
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
                    ' Read-only individual controls stay visible but disabled.
                    If strCons = "I" Then
                        ' Individual, read-only: visible but locked with READONLY "y".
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
                        ' Other constitutions, read-only: hidden, with the row hidden.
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

        ''---shows or hides the member detail controls
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Dim blnSet As Boolean
            Dim colTask As DataColumnCollection
            Dim drTask As DataRow
            Dim strShowHide As String
            ' Rebuilds TBLOMTASK from scratch with the member-detail rows. Mem shows them,
            ' read-only for U and H, and NonMem hides them.
            Try
                blnSet = False
                ' TBLOMTASK must already exist, because Remove by name throws ArgumentException
                ' when the table is absent. Dropping and re-adding the table discards every
                ' control instruction written before, so this routine has to run before Fntask,
                ' which only appends rows.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' The blank row added here stays first in TBLOMTASK. FnTaskGroup with IsNewDataRow
                ' True appends after it and does not fill it.
                drTask = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(drTask)
                ' The columns are added after the blank row, so its cells stay DBNull.
                colTask = ds.Tables("TBLOMTASK").Columns
                With colTask
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))
                End With

                strShowHide = ""
                ' Any strCusType other than Mem or NonMem leaves only the blank row.
                If strCusType = "Mem" Then
                    strShowHide = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strShowHide = "HideMemDet"
                Else
                    strShowHide = ""
                End If

                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strShowHide = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        ' Read-only members see the fields disabled, and LBLAcctID and
                        ' CBOWhetherRepatriate are also marked read-only.
                        FnTaskGroup(ds, "TXTAltID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "n"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        ' Only "Yes" shows the repatriation fields; any other value hides their
                        ' rows.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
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
                        ' Editable members get enabled, visible fields, with LBLAcctID and
                        ' CBOWhetherRepatriate still marked read-only.
                        FnTaskGroup(ds, "TXTAltID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "TXTPrdID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "LBLAcctID", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "y"c, "y"c, "y"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CBOAcctCyID", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        FnTaskGroup(ds, "CKLChargeId", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "y"c, "n"c, "n"c, "n"c, Nothing, True)
                        Else
                            ' The repatriation fields are kept enabled but hidden along with their
                            ' rows.
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y"c, "n"c, "n"c, "y"c, "n"c, Nothing, True)
                        End If
                    End If
                ElseIf strShowHide = "HideMemDet" Then
                    ' For non-members the fields stay enabled but are hidden by row. LBLAcctID and
                    ' CBOWhetherRepatriate are also marked read-only.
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
        ''' ScrXmlSchema and ScrXmlCaption must be set before any entry point is called. They are
        ''' passed to every parse and to objBL.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property

        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property

        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            ' Returns the next number of sequence Purpose. When GetCurrentValue returns an empty
            ' string, the sequence is initialised first and its first value is read with the
            ' prefix and suffix.
            Try
                Dim strCurVal, strNextVal As String
                With objseq
                    strCurVal = .GetCurrentValue(strUnqID, Purpose, "")
                    If strCurVal = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        ' This first-use path passes the prefix and suffix, not strlocation.
                        strNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return CStr(objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0).Item("Value"))
                    End If
                    ' Later values are read with strlocation and without a prefix or suffix.
                    strNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                    Return CStr(objTDll.FnXMLToDS(strNextVal, "").Tables(0).Rows(0).Item("Value"))
                End With
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes one control instruction into TBLOMTASK. The five Char flags go to ENABLE,
        ''' VISIBLE, READONLY, ROWHIDE and CLEARCTL in that order, and a flag left at Nothing is
        ''' stored as "". With IsNewDataRow False the last row is overwritten, so the table must
        ''' hold at least one row; with True a row is appended.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, _
                                    Optional ByVal yRnEnable As Char = Nothing, _
                                    Optional ByVal yRnVisible As Char = Nothing, _
                                    Optional ByVal yRnReadOnly As Char = Nothing, _
                                    Optional ByVal yRnRowHide As Char = Nothing, _
                                    Optional ByVal yRnClearCtl As Char = Nothing, _
                                    Optional ByVal FocusToCtlID As String = Nothing, _
                                    Optional ByVal IsNewDataRow As Boolean = False) As Object
            Try
                ' With three rows, intRow starts at 2. IsNewDataRow moves it to 3, and because
                ' Count is 3 a fourth row is added and written.
                Dim intRow As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim drTask As DataRow
                If IsNewDataRow Then
                    intRow = intRow + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intRow Then
                        drTask = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(drTask)
                    End If
                End If
                ' CtlID is written first on the chosen row.
                dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CTLID") = CtlID
                ' A Char left at Nothing is ChrW(0), so passing ChrW(0) also stores an empty
                ' string.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("CLEARCTL") = ""
                End If
                ' String comparison treats Nothing and "" alike, so both store an empty
                ' FOCUSTOCTRL.
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intRow).Item("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Takes the next value of sequence strPurpose and records it with SetNextValue. Returns
        ''' Nothing when no value row comes back.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
            Try
                Dim ds_GenId, ds_chk_IsNull As New DataSet
                Dim str_NextVal As String

                ''---Get seq value''
                With objseq
                    ' GetNextValue runs on the connection for strUnqID, and its result XML must
                    ' hold a Value column.
                    ds_GenId = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If ds_GenId.Tables.Count > 0 Then
                        If ds_GenId.Tables(0).Rows.Count > 0 Then
                            str_NextVal = CType(ds_GenId.Tables(0).Rows(0).Item("Value"), String)
                            ' SetNextValue is given the value just read, along with the purpose
                            ' and the branch.
                            ds_chk_IsNull = objTDll.FnXMLToDS(.SetNextValue(strUnqID, str_NextVal, strPurpose, "", strBrID), "")

                            ' When SetNextValue reports Changed other than "0", the Value it
                            ' returns replaces the one read, and that Value is returned.
                            If ds_chk_IsNull.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                str_NextVal = CType(ds_chk_IsNull.Tables(0).Rows(0).Item("Value"), String)
                            End If
                            Return str_NextVal
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Reads the next value without calling SetNextValue. Returns Nothing when the first table
        ''' has no rows.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As Object
            Try
                Dim ds_GenId, ds_chk_IsNull As New DataSet
                Dim str_NextVal As String

                ''---Get seq value''
                With objseq
                    ds_GenId = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    ' Tables(0) is read without a count check, so the result must contain a table.
                    If ds_GenId.Tables(0).Rows.Count > 0 Then
                        str_NextVal = CType(ds_GenId.Tables(0).Rows(0).Item("Value"), String)
                        Return str_NextVal
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Stamps one serialised address for saving. NC and GC apply the approval flags chosen by
        ''' FnChkApprv, plus PURPOSE, ID and SUBID. MC sets only the modification fields. A marks
        ''' the address approved either way, but fills LSTAPPRVDBY and LSTAPPRVDDT only under
        ''' auto-approval.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Try
                Dim dsScheme As New DataSet
                Dim StrRet() As String
                Dim StrAddress As String
                Dim dtSchCode As New DataTable
                StrRet = New String(2) {}

                ' The fragment must parse to a table named ITEMDET, which the address loops
                ' create.
                dsScheme = objTDll.FnXMLToDS(strAddsXml, "")

                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ''---purpose of address
                    StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If StrRet(0) = "0" Then

                        FnAssignToDS(dsScheme, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsScheme, "LSTAPPRVDDT", AccessdDt, "ITEMDET")

                        FnAssignToDS(dsScheme, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsScheme, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsScheme, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' Empty values are skipped, so existing approver fields stay as sent, and
                        ' REJECT is left as it was too.
                        FnAssignToDS(dsScheme, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsScheme, "LSTAPPRVDDT", "", "ITEMDET")

                        FnAssignToDS(dsScheme, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsScheme, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsScheme, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    ' For NC and GC, PURPOSE, ID and SUBID are set on every row.
                    FnAssignToDS(dsScheme, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsScheme, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsScheme, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    ' MC adds only the modification stamps.
                    FnAssignToDS(dsScheme, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsScheme, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    StrRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If StrRet(0) = "0" Then
                        FnAssignToDS(dsScheme, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsScheme, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsScheme, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsScheme, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsScheme, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        FnAssignToDS(dsScheme, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsScheme, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsScheme, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsScheme, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsScheme, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsScheme, "SUBID", SubID, "ITEMDET")
                End If
                ' Every operation, MC included, stamps CRTDBY and CRTDDT.
                FnAssignToDS(dsScheme, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsScheme, "CRTDDT", AccessdDt, "ITEMDET")
                StrAddress = objTDll.FnXMLInAttrFrmt(dsScheme)
                Return StrAddress

            Catch
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Sets column ItmName in table TblNumber. A missing column is created as String and filled
        ''' on every row. An existing column is also written on every row. An empty ItmVal is skipped, so
        ''' passing "" never clears a value, and a newly added column stays DBNull.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim intRow As Integer
            Try
                ' TblNumber is a String, so the table is looked up by name. The default "0" would
                ' look for a table named 0, not the first table; every caller here passes a table
                ' name.
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        ' The empty check is inside the loop, so a new column with an empty ItmVal
                        ' stays DBNull on every row.
                        If ItmVal <> "" Then
                            DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString()
                        End If
                    Next
                Else
                    If ItmVal <> "" Then
                        For intRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                            DSet.Tables(TblNumber).Rows(intRow).Item(ItmName) = ItmVal.ToString()
                        Next
                    End If
                End If

            Catch ex As Exception
                Throw
            End Try
        End Function

        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)

            Try
                ' Unlike FnAssignToDS, the column is added without a check, so an existing column
                ' throws DuplicateNameException, and only row 0 of the first table is set.
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sets strItmName on every row of the table, adding the column when it is missing. An
        ''' empty value is skipped. A DBNull passed for strItmVal fails its conversion to String
        ''' with InvalidCastException.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim FlagCol As Boolean = False
            Try
                Dim inti As Integer
                ' The column is found by a loop that matches the exact name; the value is then set
                ' on every row.
                For inti = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(inti).ColumnName = strItmName Then
                        FlagCol = True
                        Exit For
                    End If
                Next

                If Not FlagCol Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If

                ' Empty values are skipped, so a column added above stays DBNull.
                For inti = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If strItmVal <> "" Then
                        DSet.Tables(StrTblNum).Rows(inti).Item(strItmName) = strItmVal.ToString()
                    End If
                Next

            Catch
                Throw
            Finally
            End Try
        End Function


    End Class

End Namespace
