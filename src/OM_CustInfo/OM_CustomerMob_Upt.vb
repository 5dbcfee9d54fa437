' Serves a customer-master screen: each public entry point takes the screen as XML, parses it into
' DataSets, acts according to the operation tag in strOPRTN, and returns a string array with a
' status in slot 0 and the rebuilt screen XML plus messages in slot 1. FnAssgnEvToStr runs first
' in every entry point. It fills ColnEntVar and shared fields such as strUnqID, the key for
' objtxn's connection and transaction. Saves keep StrCommitFld at "-1" until any step returns
' another status, and that flag alone decides commit or rollback. FntaskMember, Fntask and
' FnTaskGroup fill TBLOMTASK with per-control display settings.
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
Imports WELNONOFRW.FRW.CBS_Config.CBS_Config
Imports WELNONO.BL_CustInfo.BL_CustomerMob_Upt
Imports WELNONOFRW.FRW.TTDraft.DAL_Draft
Imports WELNONO.DAL_CustInfo.DAL_CustomerMob_Upt
Imports WELNONO.CUS.DAL.clsDAL_CusComFunctions
Imports WELNONO.DAL_WELNONO.clsWELNONO
Imports WELNONOFRW.FRW.TTDeveloper.StrManip
Imports WELNONO.WELNONOGEN.clsWELNONOGEN
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
Imports WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized
Namespace OM_CustInfo
    Public Class OM_CustomerMob_Upt

        ''' <summary>
        ''' Supplies the connection string through GetCnStr, which FnAssgnEvToStr stores in strconn
        ''' before any entry point opens its connection.
        ''' </summary>
        Private objBbkConfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        ''' <summary>
        ''' Business-layer checks run before saving or loading: FnChkSum for matching checksums,
        ''' FnKeyvaldtn for key validation and FnChkExists. Its ScrXmlSchema and ScrXmlCaption are
        ''' copied from this class's values just before each use, so they always match what the
        ''' caller last set here.
        ''' </summary>
        Private objBL As New WELNONO.BL_CustInfo.BL_CustomerMob_Upt()
        ''' <summary>
        ''' Draft store with FnInsertDraft, FnUpdateDraft, FnGetDraft and FnDeleteDraft. Each call
        ''' takes strUnqID, so it runs on the connection and transaction opened through objtxn.
        ''' </summary>
        Private objdraft As New WELNONOFRW.FRW.TTDraft.DAL_Draft()

        ''' <summary>
        ''' Customer-master data access: inserts, updates, deletes, fetches, constitution and
        ''' product lookups, and child-record checks. Every call gets strUnqID so it shares the
        ''' connection already open under that key.
        ''' </summary>
        Private objdal As New WELNONO.DAL_CustInfo.DAL_CustomerMob_Upt
        Private objdalcom As New CUS.DAL.clsDAL_CusComFunctions

        Private ObjWELNONO As New DAL_WELNONO.clsWELNONO
        Private objTDll As New WELNONOFRW.FRW.TTDeveloper.StrManip
        Private objWELNONOGEN As New WELNONOGEN.clsWELNONOGEN
        Private objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage

        ''' <summary>
        ''' Connection and transaction holder addressed by strUnqID. Each entry point opens with
        ''' FuncCreateConnection and closes with FuncCloseConnection in its Finally block, so every
        ''' call within one request must use the same key string.
        ''' </summary>
        Private objtxn As New DAComCon
        ''' <summary>
        ''' Sequence generator behind FnSeqNoGen, FnSetAutoNum and FnGetAutoNum. Its replies are
        ''' XML, and the number is read from the Value column of the first row.
        ''' </summary>
        Private objseq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
        ''' <summary>
        ''' Pending-record store. FnChkApprv chooses between direct and pending saves.
        ''' FnInsertUnAuth and FnUpdateUnAuth store screen snapshots, FnFetchFrmUnAuth and
        ''' FnGETUnAuth read them, and FnApprove, FnReject, FnDeleteUnAuth and FnDelUnAuthRecs close
        ''' them out.
        ''' </summary>
        Private objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        ''''ADDRESS
        Private objadd As New DAL_Address

#Region "Variable Declarations"

        ''' <summary>
        ''' The working DataSets are fields, not locals, so they keep their contents from one call
        ''' to the next on the same instance. Each entry point parses the incoming XML into dsRtn,
        ''' but sets such as dsAddRef, DsSel or dsnew keep earlier contents until a branch assigns
        ''' them again.
        ''' </summary>
        Private dsRtn As New DataSet, dsBy As New DataSet, ds As New DataSet, DsSel As New DataSet
        Private dss As New DataSet, dsdraft As New DataSet, dsChrgTmp As New DataSet, dsnew As New DataSet
        Private DsObj As New DataSet, dsAddRef As New DataSet, dsAdd As New DataSet, dsDesc As New DataSet
        Private dssnew As New DataSet, dssupd As New DataSet
        Private dsreturn As New DataSet
        Private DRW As DataRow, dradd As DataRow
        ''' <summary>
        ''' Each array declared with (2) has slots 0 to 2. Across this class, slot 0 carries a
        ''' status string and slot 1 an XML payload or message text. StrRet and strLclRet are also
        ''' the arrays several entry points return, and some calls replace them outright with a
        ''' callee's result.
        ''' </summary>
        Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2), strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2), StrSelChkLstItems() As String
        ''' <summary>
        ''' inti is the loop index for building the charge-id list in FnCallFrmUIEvent, and IntVald
        ''' is the loop index for the child-record messages in FnDeleteFrmDB.
        ''' </summary>
        Private inti, IntVald As Integer
#End Region

        ''' <summary>
        ''' Builds the blank screen for a new customer. It parses the incoming XML, stamps branch
        ''' and business date from the event variables, fills placeholder defaults and loads the
        ''' default constitution from the database. It returns "-1" in slot 0 and the screen XML in
        ''' slot 1, and the connection opened here is closed in Finally on every path.
        ''' </summary>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim ds As New DataSet, strInitRet(2) As String

                ' This local ds shadows the field ds. FnAssgnEvToStr fills it, but everything
                ' after works on dsRtn.
                ds.DataSetName = "DETAIL"

                ' Must come first because it sets ColnEntVar, strconn and strUnqID. The next
                ' parse, the event-variable reads and the connection all depend on those values.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' Parses the screen again into the field dsRtn with _ScrXmlSchema. The writes
                ' below assume row 0 exists in CUS_tCusMst, TBLCONTROL and CUS_tMemSubmittedId; a
                ' missing row raises an exception that is rethrown.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' The logged-in branch (evBrId) becomes both the customer's branch and the
                ' operating branch in TBLCONTROL.
                dsRtn.Tables("CUS_tCusMst").Rows(0)("BrId") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                dsRtn.Tables("TBLCONTROL").Rows(0)("BusnsDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                dsRtn.Tables("TBLCONTROL").Rows(0)("OprBrID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")

                ' Fixed placeholder values for a new record. The DOB placeholder later feeds the
                ' checksum in FnSetToDB, which drops its hyphens and uses the digits as they
                ' stand.
                dsRtn.Tables("CUS_tCusMst").Rows(0)("IncTaxReq") = "Not-Avail"
                dsRtn.Tables("CUS_tCusMst").Rows(0)("Occupation") = "Not-Avail"
                dsRtn.Tables("CUS_tCusMst").Rows(0)("DOB") = "01-01-1900"
                dsRtn.Tables("CUS_tMemSubmittedId").Rows(0)("IdNo") = "0"
                dsRtn.Tables("CUS_tMemSubmittedId").Rows(0)("IdShrtDescr") = "Not Avail"


                ' Opened only after FnAssgnEvToStr has built strUnqID, because the connection is
                ' registered under that key.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Fn_CUS_sConstIndividual returns XML whose first table must have a first row.
                ' Otherwise the Rows(0) reads throw, and the exception is rethrown after Finally
                ' closes the connection.
                DsObj = objTDll.FnXMLToDS(objdal.Fn_CUS_sConstIndividual(strUnqID), "")
                ' These writes go to dsRtn.Tables(0) by position, while FnSetToDB reads ConstCode
                ' from CUS_tCusMst by name. Both refer to the same value only while that table is
                ' the first in the schema.
                dsRtn.Tables(0).Rows(0)("ConstCode") = DsObj.Tables(0).Rows(0)("CONSTCODE")
                dsRtn.Tables(0).Rows(0)("DConstCode") = DsObj.Tables(0).Rows(0)("CONSTNAME")
                ' ConstypeHdn keeps the constitution type on the screen. Later handlers compare it
                ' with "Individual" to choose the "I" or "O" control layout.
                dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = DsObj.Tables(0).Rows(0)("ConstType")



                ' "-1" is the status this class returns in slot 0 for a successful call.
                strInitRet(0) = "-1"
                strInitRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strInitRet

            Catch
                Throw
            Finally
                ' Runs on success and on rethrown errors alike, so the connection registered under
                ' strUnqID is not left open.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
#Region "Properties"
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(ByVal scrid As String)
                _ParentScrId = scrid
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
            End Get
            Set(ByVal mnuid As String)
                _ParentMnuId = mnuid
            End Set
        End Property
        Public Property ParentXML() As String
            Get
                Return _ParentXML
            End Get
            Set(ByVal strXML As String)
                _ParentXML = strXML
            End Set
        End Property


        '' Write your Declarations Here ''
        Dim ColnEntVar() As Collection
        Dim _ParentMnuId As String
        ''' <summary>
        ''' Schema passed to every FuncGetXMLString and handed to objBL and objdal. Callers set it
        ''' through ScrXmlSchema before calling any entry point.
        ''' </summary>
        Dim _ScrXmlSchema As String
        Dim _ParentXML As String
        ''' <summary>
        ''' Serialized copy of dsRtn that FnSetToDB hands to FnInsertUnAuth or FnUpdateUnAuth. It is
        ''' rebuilt before each such call so it includes the status changes just made to grids and
        ''' addresses.
        ''' </summary>
        Private strScrChangXML As String
        ''' <summary>
        ''' Caption XML used with FnReadCaption to put field captions into messages; it is set
        ''' through ScrXmlCaption.
        ''' </summary>
        Private _ScrXmlCaption As String
        Private _ParentScrId As String

#End Region

        ''' <summary>
        ''' Per-call string state. FnAssgnEvToStr fills the event-derived values, and each entry
        ''' point fills keys such as strScrMnVal and strPKID. Helper methods read these fields
        ''' directly instead of taking parameters, so they depend on the entry point having set them
        ''' earlier in the same call.
        ''' </summary>
        Dim strCrtdBy As String, StrMnuId As String, strerrmsg1 As String
        Dim SelectedItems As String, StrChrgId As String, strapprove As String
        Dim strPKID As String, StrBrId As String, strchecksum As String
        Dim StrCommitFld As String, stradd As String, strCrtdDtTime As String
        ''' <summary>
        ''' strerrmsg collects message XML through FuncAppendMessage during a call. FuncSetXMLString
        ''' folds it into slot 1 of the result at the end.
        ''' </summary>
        Dim strerrmsg As String, strlang As String, strTblName As String
        ''' <summary>
        ''' strOPRTN is the operation tag that selects the branch in FnSetToDB and FnFetchFrmDB.
        ''' strUnqID is the key for objtxn. strScrMnVal is "BrId|CusID", the key for pending and
        ''' draft records.
        ''' </summary>
        Dim strOPRTN As String, strUnqID As String, strScrMnVal As String, strMsgID As String
        Dim StrFldNm As String, StrtblNm As String, mode As String
        Dim strconn As String, strPrdId As String, StrDispFld As String, strCusId As String
        Dim StrMsgParam As String, strscreenxml As String, StrOprBrId As String
        ''' <summary>
        ''' strtxnflag is "Y" while a transaction is open in FnSetToDB. Its Finally rolls back when
        ''' the flag is still "Y", which happens only if an exception escapes in the middle of a
        ''' branch.
        ''' </summary>
        Dim strtxnflag As String, strScrID As String
        Dim tranmode1, tranmode2 As Boolean

        ''' <summary>
        ''' Parses strXML into DS and ColnEntVar with the screen schema, then reads the event
        ''' variables that every entry point needs. DS is ByRef, so the caller's variable (the field
        ''' ds or a local) receives the parsed screen.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try

                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, DS, strerrmsg, _ScrXmlSchema)
                ' The connection string is read again on every call rather than cached.
                strconn = objBbkConfig.GetCnStr

                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")

                ' The connection key joins user id, menu id and event date-time, then strips the
                ' spaces. For example, "u1", "m9" and "a b" give "u1m9ab". Two calls with the same
                ' three values produce the same key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                strUnqID = Replace(strUnqID, " ", "")

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Saves the screen according to strOPRTN. One If chain handles "NC" and "GC", which insert
        ''' a new customer under a generated number, and "MC", which changes an existing one. A
        ''' second chain handles "NF" and "GF" (draft insert and update), "A" (approval) and "R"
        ''' (rejection). Each branch opens a transaction, collects step statuses in StrCommitFld,
        ''' commits or rolls back, and returns StrRet with the screen XML and messages. Validation
        ''' failures return early, before any transaction exists.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Dim DsGrid1 As New DataSet, Dsmemtype As New DataSet
                Dim ds1 As New DataSet, dsdbl As New DataSet

                Dim strAutoNum, strConstTyp, Str_Cus_ID, strNewAcctID, strnew, strAddRef, strAdds, Purp As String
                Dim strUpd, strAprvl, StrConst, strfinalxml As String
                Dim index, index1, index2, j, k As Integer
                Dim strCntDigNum As Integer
                Dim strGrid1 As Object, strGrid5 As Object, strret1 As Object, strret2 As Object
                Dim strGrdDetail As String, strGrdMemType As String
                Dim dsinner As DataSet

                ' StrCommitFld starts at "-1". Every later step that returns anything else sets it
                ' to "0", and only an untouched "-1" leads to a commit.
                strNewAcctID = "0"
                StrCommitFld = "-1"
                strapprove = ""
                ' dsAdd is created fresh on each call because the address steps add a table named
                ' ITEMDET to it. Adding that name twice to one DataSet raises
                ' DuplicateNameException.
                dsAdd = New DataSet
                ' The screen is parsed twice. FnAssgnEvToStr leaves the screen as received in the
                ' field ds, and dsRtn gets a separate copy that this method edits. Later steps
                ' read grid XML back from ds, so they see it without the audit columns stamped
                ' into dsRtn.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' BrId and CusID are read from the first screen table by position.
                StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
                Str_Cus_ID = dsRtn.Tables(0).Rows(0)("CusID")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' Key for pending and draft records: BrId "101" and CusID "55" give "101|55". It
                ' is recomputed once a new customer id has been generated.
                strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("CusID")
                strTblName = dsRtn.Tables(0).TableName
                dsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                dsRtn.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId

                ' MemLName is the display text stored with pending and draft records.
                StrDispFld = dsRtn.Tables("CUS_tCusMst").Rows(0)("MemLName")
                strAutoNum = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' Insert path. The "MC" branch further down handles changes to an existing
                ' customer.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    strchecksum = ""

                    ' Checksum = first two letters of MemLName + last two letters + DOB without
                    ' hyphens + first letter of Gender. MemLName "KUMAR", DOB "11-22-33" and
                    ' Gender "Male" give "KU"+"AR"+"112233"+"M" = "KUAR112233M". A one-letter name
                    ' such as "X" contributes "XX".
                    strchecksum = Left(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName")), 2) + Right(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName")), 2) + Replace((CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("DOB"))), "-", "") + Left(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("Gender")), 1)
                    dsRtn.Tables("Cus_tCusMst").Rows(0)("CheckSum") = strchecksum
                    ' Re-serialized so that FnChkSum sees the new CheckSum value.
                    strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' AllowOverride arrives here as a String and is passed unchanged to FnChkSum
                    ' and to the DAL calls.
                    StrRet = objBL.FnChkSum(strUnqID, strXml, Str_Cus_ID, AllowOverride)

                    ' A "0" from FnChkSum comes with the matching record in slot 1. Without
                    ' override, that result goes straight back to the caller before any
                    ' transaction is opened. With override, the new row takes the match's SNo + 1;
                    ' a stored 3 gives 4.
                    If StrRet(0) = "0" Then
                        ' AllowOverride is a String compared with True, so the comparison converts
                        ' it. "True" passes and "False" does not.
                        If AllowOverride = True Then
                            DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                            If DsSel.Tables.Count > 0 Then
                                strfinalxml = DsSel.Tables(0).Rows(0)("CheckSum")
                                strCntDigNum = DsSel.Tables(0).Rows(0)("SNo") + 1
                                dsRtn.Tables(0).Rows(0)("SNo") = strCntDigNum
                            End If
                        Else
                            Return StrRet
                        End If
                    End If

                    ' FnKeyvaldtn sees the checksum and SNo set above. A "0" result is returned at
                    ' once, still with no transaction open.
                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))

                    If strLclRet(0) = "0" Then Return strLclRet

                    ' The transaction starts only here, after every early return, so those returns
                    ' leave nothing to roll back. Finally still closes the connection.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)

                    ' Takes and records the next "CUS" sequence value, which becomes the new
                    ' customer id below.
                    strAutoNum = FnSetAutoNum(strUnqID, "CUS", "")


                    ' Looks up ConstType for the chosen constitution. The result must contain a
                    ' first row, or Rows(0) throws.
                    dsdbl = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, CType(dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode"), String)), "")

                    strConstTyp = dsdbl.Tables(0).Rows(0)("ConstType")

                    ' ShrType maps to one letter: "ASRep", "ASNonRep" or "ASInst" give "A", "BS"
                    ' gives "B", and anything else gives "N". The match here is case-sensitive.
                    StrConst = dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType")

                    If StrConst = "ASRep" Or StrConst = "ASNonRep" Or StrConst = "ASInst" Then
                        StrConst = "A"
                    ElseIf StrConst = "BS" Then
                        StrConst = "B"
                    Else
                        StrConst = "N"
                    End If

                    ' The generated number replaces whatever CusID the screen sent. It is trimmed
                    ' into the master row, the share account's AcctID and TBLCONTROL.NewCusID, so
                    ' all three agree.
                    Str_Cus_ID = strAutoNum

                    dsRtn.Tables(0).Rows(0)("CusId") = Str_Cus_ID.Trim
                    dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("AcctID") = Str_Cus_ID.Trim
                    dsRtn.Tables("TBLCONTROL").Rows(0)("NewCusID") = Str_Cus_ID.Trim

                    ' Rebuilt with the new id, for example "101|000123". Every pending-record call
                    ' after this uses the new key.
                    strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("CusID")
                    dsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                    dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum") = strAutoNum

                    ' Screen snapshot taken before the status columns are stamped. It is rebuilt
                    ' before the FnInsertUnAuth call further down.
                    strScrChangXML = objTDll.FnDSToXML(dsRtn)
                    ' Adds message P010 with the CusID caption and the new id, so the caller
                    ' learns the generated number.
                    StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & Str_Cus_ID, "")
                    ' FnChkApprv decides the path. "0" stamps every table as approved by "AUTO"
                    ' and sets strapprove to "0". Any other result stamps the tables as waiting,
                    ' with SendToEdit "Y" and Approve "N".
                    strLclRet = objuna.FnChkApprv(strUnqID, StrMnuId)


                    ' A transaction is open from here on; Finally rolls it back if an exception
                    ' leaves this flag at "Y".
                    strtxnflag = "Y"

                    If strLclRet(0) = "0" Then

                        strapprove = "0"

                        dsRtn = dsRtn.Copy

                        ' FnAssignToDS writes the value into every row of the named table, adding
                        ' the column first if the table lacks it.
                        FnAssignToDS(dsRtn, "LstApprvdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LstApprvdBy", "AUTO", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "SendToEdit", "N", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Approve", "Y", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Reject", "N", "CUS_tCusMst")

                        ' Grid XML arrives in attribute form. It is converted to element form and
                        ' reparsed so each cell becomes a column. The table is then renamed
                        ' ITEMDET so FnAssignToDS can address it, stamped, and written back in
                        ' attribute form.
                        strGrid1 = dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")

                        ' An empty grid string, or a grid without tables or rows, is left
                        ' unchanged.
                        If strGrid1 <> "" Then
                            DsGrid1 = objTDll.FnXMLToDS(strGrid1, "")

                            If DsGrid1.Tables.Count > 0 Then
                                If DsGrid1.Tables(0).Rows.Count > 0 Then
                                    strGrid1 = objTDll.FnXMLInEltFrmt(DsGrid1)
                                    DsGrid1 = objTDll.FnXMLToDS(strGrid1, "")
                                    DsGrid1.Tables(0).TableName = "ITEMDET"

                                    ' FnAssignToDS already stamps every row, so each pass of this
                                    ' loop repeats the same writes.
                                    For index = 0 To DsGrid1.Tables(0).Rows.Count - 1
                                        FnAssignToDS(DsGrid1, "LstApprvdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DsGrid1, "LstApprvdBy", "AUTO", "ITEMDET")
                                        FnAssignToDS(DsGrid1, "SendToEdit", "N", "ITEMDET")
                                        FnAssignToDS(DsGrid1, "Approve", "Y", "ITEMDET")
                                        FnAssignToDS(DsGrid1, "CrtdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DsGrid1, "CrtdBy", strCrtdBy, "ITEMDET")
                                        FnAssignToDS(DsGrid1, "Reject", "N", "ITEMDET")
                                    Next
                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsGrid1)
                                End If
                            End If
                        End If

                        ' Unlike the detail grid, this grid is not checked for empty text. It must
                        ' parse to at least one table, or Tables(0) throws.
                        strGrid5 = dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                        Dsmemtype = objTDll.FnXMLToDS(strGrid5, "")
                        strGrid5 = objTDll.FnXMLInEltFrmt(Dsmemtype)
                        Dsmemtype = objTDll.FnXMLToDS(strGrid5, "")
                        Dsmemtype.Tables(0).TableName = "ITEMDET"

                        For index = 0 To Dsmemtype.Tables(0).Rows.Count - 1
                            FnAssignToDS(Dsmemtype, "LstApprvdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(Dsmemtype, "LstApprvdBy", "AUTO", "ITEMDET")
                            FnAssignToDS(Dsmemtype, "SendToEdit", "N", "ITEMDET")
                            FnAssignToDS(Dsmemtype, "Approve", "Y", "ITEMDET")
                            FnAssignToDS(Dsmemtype, "CrtdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(Dsmemtype, "CrtdBy", strCrtdBy, "ITEMDET")
                            FnAssignToDS(Dsmemtype, "Reject", "N", "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(Dsmemtype)

                        ' ChargeID holds the pipe-separated charge list built by FnCallFrmUIEvent.
                        ' The charge rows are stamped only when it is non-empty.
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

                        ' strUpd is "Y" on this path and "N" on the waiting path.
                        ' FuncCus_sInsCusMst receives it together with AllowOverride and the
                        ' operation tag.
                        strUpd = "Y"

                        strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strUpd, AllowOverride, strOPRTN)

                        ' Any status other than "-1" marks the save as failed.
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                    Else


                        ' Empty values still go through FnAssignToDS, but it only adds a missing
                        ' column and never writes "". An approval date already present in the XML
                        ' therefore stays.
                        FnAssignToDS(dsRtn, "LstApprvdDt", "", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LstApprvdBy", "", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "SendToEdit", "Y", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Approve", "N", "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdDt", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "CrtdBy", strCrtdBy, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "Reject", "N", "CUS_tCusMst")

                        strGrid1 = dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")

                        If strGrid1 <> "" Then
                            DsGrid1 = objTDll.FnXMLToDS(strGrid1, "")

                            If DsGrid1.Tables.Count > 0 Then
                                If DsGrid1.Tables(0).Rows.Count > 0 Then
                                    strGrid1 = objTDll.FnXMLInEltFrmt(DsGrid1)
                                    DsGrid1 = objTDll.FnXMLToDS(strGrid1, "")
                                    DsGrid1.Tables(0).TableName = "ITEMDET"
                                    For index = 0 To DsGrid1.Tables(0).Rows.Count - 1
                                        FnAssignToDS(DsGrid1, "LstApprvdDt", "", "ITEMDET")
                                        FnAssignToDS(DsGrid1, "LstApprvdBy", "", "ITEMDET")
                                        FnAssignToDS(DsGrid1, "SendToEdit", "Y", "ITEMDET")
                                        FnAssignToDS(DsGrid1, "Approve", "N", "ITEMDET")
                                        FnAssignToDS(DsGrid1, "CrtdDt", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DsGrid1, "CrtdBy", strCrtdBy, "ITEMDET")
                                        FnAssignToDS(DsGrid1, "Reject", "N", "ITEMDET")
                                    Next
                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsGrid1)
                                End If
                            End If
                        End If

                        strGrid5 = dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")

                        Dsmemtype = objTDll.FnXMLToDS(strGrid5, "")
                        strGrid5 = objTDll.FnXMLInEltFrmt(Dsmemtype)
                        Dsmemtype = objTDll.FnXMLToDS(strGrid5, "")
                        Dsmemtype.Tables(0).TableName = "ITEMDET"
                        For index = 0 To Dsmemtype.Tables(0).Rows.Count - 1
                            FnAssignToDS(Dsmemtype, "LstApprvdDt", "", "ITEMDET")
                            FnAssignToDS(Dsmemtype, "LstApprvdBy", "", "ITEMDET")
                            FnAssignToDS(Dsmemtype, "SendToEdit", "Y", "ITEMDET")
                            FnAssignToDS(Dsmemtype, "Approve", "N", "ITEMDET")
                            FnAssignToDS(Dsmemtype, "CrtdDt", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(Dsmemtype, "CrtdBy", strCrtdBy, "ITEMDET")
                            FnAssignToDS(Dsmemtype, "Reject", "N", "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(Dsmemtype)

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

                        strUpd = "N"

                        strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strUpd, AllowOverride, strOPRTN)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                    End If

                    '''''' ADDRESS START
                    If strLclRet(0) = "-1" Then

                        ' Works on a copy so the address XML can be parsed and changed without
                        ' touching dsRtn.
                        ds1 = dsRtn.Copy()
                        ' Reads the first TBLCONTROL column by position. This block treats that
                        ' column as the address XML and writes the updated version to the ADDRESS
                        ' column, so ADDRESS must remain the first column of TBLCONTROL.
                        strAddRef = ds1.Tables("TBLCONTROL").Rows(0)(0)

                        If strAddRef <> "" Then
                            dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                            strAddRef = objTDll.FnXMLInEltFrmt(dsAddRef)
                            dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                            ' dsAdd gets one ITEMDET table with a single row that acts as a
                            ' buffer. Each address row is copied into row 0 and serialized on its
                            ' own.
                            dsAdd.Tables.Add("ITEMDET")
                            dradd = dsAdd.Tables("ITEMDET").NewRow()
                            dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                            stradd = ""

                            ' Columns are created during the first address row only. Later rows
                            ' overwrite row 0 by column index, which works because all rows share
                            ' the same columns. Three address rows yield three one-row XML
                            ' fragments.
                            For index1 = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                For index2 = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                    If index1 = 0 Then
                                        dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(index2).ColumnName)
                                    End If
                                    dsAdd.Tables("ITEMDET").Rows(0)(index2) = dsAddRef.Tables(0).Rows(index1)(index2)
                                Next

                                strAddRef = objTDll.FnXMLInAttrFrmt(dsAdd)
                                ' Stamps approval fields, purpose "CUS", the customer id and SubID
                                ' "1" on the fragment. FnAssignAddsToDS holds the per-operation
                                ' rules.
                                strnew = FnAssignAddsToDS("CUS", Str_Cus_ID, "1", strAddRef, strCrtdDtTime, strCrtdBy, strOPRTN)
                                stradd &= strnew
                            Next

                            ' Each fragment has its own NewDataSet root. Removing every root tag
                            ' and wrapping the result once turns
                            ' "<NewDataSet>a</NewDataSet><NewDataSet>b</NewDataSet>" into
                            ' "<NewDataSet>ab</NewDataSet>".
                            stradd = Replace(stradd, "<NewDataSet>", "")
                            stradd = Replace(stradd, "</NewDataSet>", "")
                            stradd = "<NewDataSet>" & stradd & "</NewDataSet>"

                            ' One call saves all address rows inside the current transaction.
                            StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "N", "")
                            If StrAddRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            ' Address rows marked "I" are changed to "U" in the copy that goes
                            ' back onto the screen, so the stored snapshot no longer lists them as
                            ' new.
                            stradd = ds1.Tables("TBLCONTROL").Rows(0)(0)
                            If (stradd <> "") Then
                                ds1 = objTDll.FnXMLToDS(stradd, "")
                                ds1.Tables(0).TableName = "ITEMDET"
                                For index = 0 To ds1.Tables("ITEMDET").Rows.Count - 1
                                    If ds1.Tables("ITEMDET").Rows(index).Item("STATUS") = "I" Then
                                        ds1.Tables("ITEMDET").Rows(index).Item("STATUS") = "U"
                                    End If
                                Next
                                stradd = objTDll.FnXMLInAttrFrmt(ds1)
                            End If
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = stradd
                        End If

                            ' The grids are rebuilt from ds, the screen as received, not from the
                            ' stamped dsRtn. Rows tagged "NI" in GrdRecStatus become "U", and the
                            ' result replaces the grid XML in dsRtn. Where a grid is replaced, its
                            ' stamped audit columns do not reach the snapshot.
                            index = 0
                            DsGrid1 = New DataSet
                            strGrid1 = ds.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")

                            If strGrid1 <> "" Then
                                DsGrid1 = objTDll.FnXMLToDS(strGrid1, "")
                                If DsGrid1.Tables.Count > 0 Then
                                    If DsGrid1.Tables(0).Rows.Count > 0 Then
                                        ' The table is addressed by name here, so the grid XML
                                        ' must already name its rows ITEMDET.
                                        For index = 0 To DsGrid1.Tables("ITEMDET").Rows.Count - 1
                                            If DsGrid1.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "NI" Then
                                                DsGrid1.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "U"
                                            End If
                                        Next
                                        dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsGrid1)
                                    End If
                                End If
                            End If

                            index = 0
                            Dsmemtype = New DataSet
                            strGrid5 = ds.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                            Dsmemtype = objTDll.FnXMLToDS(strGrid5, "")
                            ' There is no empty check here, so the member-type grid must parse to
                            ' an ITEMDET table.
                            For index = 0 To Dsmemtype.Tables("ITEMDET").Rows.Count - 1
                                If Dsmemtype.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "NI" Then
                                    Dsmemtype.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "U"
                                End If
                            Next
                            dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(Dsmemtype)

                            ' The snapshot now carries the new id, the updated address statuses
                            ' and the re-tagged grids. It is filed as a pending record under the
                            ' menu and strScrMnVal.
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)

                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                    End If

                    ' After an insert from a draft, the draft under strPKID is deleted in the same
                    ' transaction.
                    If strOPRTN = "GC" Then
                        StrRet = objdraft.FnDeleteDraft(strUnqID, strPKID)
                        If StrRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                    End If
                    ' Appends the default control settings for the "I" layout to TBLOMTASK in
                    ' dsRtn.
                    Fntask(dsRtn)
                    ' Message choice: success with automatic approval gives P020, success waiting
                    ' for approval gives P006, and any failed step gives E001 with status "0".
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

                    ' On success, FnChkApprv is asked again. When it returns "0", FnInsertUnAuth
                    ' runs once more with strScrChangXML, and the commit happens only if that
                    ' insert returns "-1"; otherwise the whole save is rolled back.
                    If StrCommitFld = "-1" Then
                        strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If strAppRet(0) = "0" Then
                            Dim strRetIns(2) As String
                            strRetIns = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)

                            If strRetIns(0) <> "-1" Then
                                objtxn.FuncRollbackTransaction(strUnqID)
                            Else
                                objtxn.FuncCommitTransaction(strUnqID)
                            End If
                        Else
                            objtxn.FuncCommitTransaction(strUnqID)
                        End If

                        ' Reset so that Finally does not roll back a transaction that is already
                        ' finished.
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                ElseIf strOPRTN = "MC" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' The checksum is rebuilt from the current name, DOB and gender and compared
                    ' with the stored CheckSum. The duplicate check runs only when the two differ.
                    ' Changing MemLName from "KUMAR" to "KUMARI" turns "KUAR…" into "KURI…", which
                    ' triggers FnChkSum.
                    If dsRtn.Tables("Cus_tCusMst").Rows(0)("CheckSum") <> Left(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName")), 2) + Right(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("MemLName")), 2) + Replace((CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("DOB"))), "-", "") + Left(CStr(dsRtn.Tables("Cus_tCusMst").Rows(0)("Gender")), 1) Then
                        strXml = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                        StrRet = objBL.FnChkSum(strUnqID, strXml, Str_Cus_ID, AllowOverride)


                        ' Same override rule as on the insert path. Without override the match is
                        ' returned before any transaction; with override, SNo becomes the match's
                        ' SNo + 1.
                        If StrRet(0) = "0" Then
                            If AllowOverride = True Then
                                DsSel = objTDll.FnXMLToDS(StrRet(1), "")
                                If DsSel.Tables.Count > 0 Then
                                    strfinalxml = DsSel.Tables(0).Rows(0)("CheckSum")
                                    strCntDigNum = DsSel.Tables(0).Rows(0)("SNo") + 1
                                    dsRtn.Tables(0).Rows(0)("SNo") = strCntDigNum
                                End If
                            Else
                                Return StrRet
                            End If
                        End If
                    End If

                    strLclRet = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If strLclRet(0) = "0" Then Return strLclRet

                    ' The approval mode is read before the transaction begins. It decides between
                    ' updating the master at once and routing the change through a pending record.
                    strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)

                    strtxnflag = "Y"

                    ' "0" path: the master is updated directly by FuncCUS_sUPDCusMst with flags
                    ' "Y" and "N", and the addresses are saved with FuncSetToDB flag "Y".
                    If strAppRet(0) = "0" Then
                        strUpd = "Y"

                        strAprvl = "N"
                        FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tCusMst")

                        SelectedItems = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")

                        If SelectedItems <> "" Then
                            ' LSTMODDT is passed empty, so an existing charge modification date is
                            ' kept while LSTMODBY becomes "Auto".
                            FnAssignToDS(dsRtn, "LSTMODDT", "", "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LSTMODBY", "Auto", "CUS_tAcctCharges")
                        End If

                        strGrid5 = dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                        Dsmemtype = objTDll.FnXMLToDS(strGrid5, "")
                        strGrid5 = objTDll.FnXMLInEltFrmt(Dsmemtype)
                        Dsmemtype = objTDll.FnXMLToDS(strGrid5, "")
                        Dsmemtype.Tables(0).TableName = "ITEMDET"


                        For index = 0 To Dsmemtype.Tables(0).Rows.Count - 1
                            FnAssignToDS(Dsmemtype, "LSTMODDT", strCrtdDtTime, "ITEMDET")
                            FnAssignToDS(Dsmemtype, "LSTMODBY", strCrtdBy, "ITEMDET")
                        Next
                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(Dsmemtype)

                        strGrid1 = dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")

                        If strGrid1 <> "" Then
                            DsGrid1 = objTDll.FnXMLToDS(strGrid1, "")

                            If DsGrid1.Tables.Count > 0 Then
                                If DsGrid1.Tables(0).Rows.Count > 0 Then
                                    strGrid1 = objTDll.FnXMLInEltFrmt(DsGrid1)
                                    DsGrid1 = objTDll.FnXMLToDS(strGrid1, "")
                                    DsGrid1.Tables(0).TableName = "ITEMDET"

                                    For index = 0 To DsGrid1.Tables(0).Rows.Count - 1
                                        FnAssignToDS(DsGrid1, "LSTMODDT", strCrtdDtTime, "ITEMDET")
                                        FnAssignToDS(DsGrid1, "LSTMODBY", strCrtdBy, "ITEMDET")
                                    Next
                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsGrid1)
                                End If
                            End If
                        End If

                        ' The caption argument is empty here; the approval branch passes
                        ' _ScrXmlCaption instead.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strUpd, strAprvl, strOPRTN, "")

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        ' Unlike the insert path, this path checks that the address XML parses to
                        ' a table rather than checking the string for emptiness.
                        ds1 = dsRtn.Copy()
                        strAddRef = ds1.Tables("TBLCONTROL").Rows(0)(0)

                        dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                        If dsAddRef.Tables.Count > 0 Then
                        strAddRef = objTDll.FnXMLInEltFrmt(dsAddRef)
                        dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                        dsAdd.Tables.Add("ITEMDET")
                        dradd = dsAdd.Tables("ITEMDET").NewRow()
                        dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                        strAdds = ""
                        Purp = "CUS"

                        ' ID and PURPOSE are appended to the column list when missing, so they
                        ' exist before dsAdd copies the columns. During the copy, every row gets
                        ' the current Str_Cus_ID as ID and "CUS" as PURPOSE instead of its own
                        ' values.
                        If (dsAddRef.Tables(0).Columns.Contains("ID")) = False Then
                            dsAddRef.Tables(0).Columns.Add("ID")
                        End If
                        If (dsAddRef.Tables(0).Columns.Contains("PURPOSE")) = False Then
                            dsAddRef.Tables(0).Columns.Add("PURPOSE")
                        End If

                        For index1 = 0 To dsAddRef.Tables(0).Rows.Count - 1
                            For index2 = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                If index1 = 0 Then
                                    dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(index2).ColumnName)
                                End If
                                If dsAddRef.Tables(0).Columns(index2).ColumnName = "ID" Then
                                    dsAdd.Tables("ITEMDET").Rows(0)(index2) = Str_Cus_ID
                                Else
                                    If dsAddRef.Tables(0).Columns(index2).ColumnName = "PURPOSE" Then
                                        dsAdd.Tables("ITEMDET").Rows(0)(index2) = Purp
                                    Else
                                        dsAdd.Tables("ITEMDET").Rows(0)(index2) = dsAddRef.Tables(0).Rows(index1)(index2)
                                    End If
                                End If

                            Next

                            strAddRef = objTDll.FnXMLInAttrFrmt(dsAdd)
                            strnew = FnAssignAddsToDS("CUS", Str_Cus_ID, "1", strAddRef, strCrtdDtTime, strCrtdBy, strOPRTN)
                            strAdds &= strnew
                        Next

                        strAdds = Replace(strAdds, "<NewDataSet>", "")
                        strAdds = Replace(strAdds, "</NewDataSet>", "")
                        strAdds = "<NewDataSet>" & strAdds & "</NewDataSet>"

                        ' FuncSetToDB gets flag "Y" here, whereas the insert path and the pending
                        ' paths pass "N".
                        StrAddRet = objadd.FuncSetToDB(strUnqID, strAdds, "Y", "")
                        If StrAddRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        End If
                    Else
                        ' Looks for an existing pending record under this key. A "0" result takes
                        ' the branch that files a new pending record with FnInsertUnAuth; any
                        ' other result takes the branch that updates it with FnUpdateUnAuth.
                        StrUnRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                        FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tCusMst")
                        FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tCusMst")

                        SelectedItems = dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")

                        If SelectedItems <> "" Then
                            FnAssignToDS(dsRtn, "LSTMODDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDS(dsRtn, "LSTMODBY", strCrtdBy, "CUS_tAcctCharges")
                        End If


                        ' Both pending branches save the master through FuncCus_sInsCusMst with
                        ' "N", re-tag the grids, and save only the address rows marked "I".
                        If StrUnRet(0) = "0" Then

                            strUpd = "Y"
                            strAprvl = "N"
                            strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strAprvl, AllowOverride, strOPRTN)

                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            index = 0
                            DsGrid1 = New DataSet
                            ' Grid statuses are read from ds, the screen as received, as on the
                            ' insert path.
                            strGrdDetail = ds.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")

                            If strGrdDetail <> "" Then
                                DsGrid1 = objTDll.FnXMLToDS(strGrdDetail, "")
                                If DsGrid1.Tables.Count > 0 Then
                                    If DsGrid1.Tables(0).Rows.Count > 0 Then

                                        For index = 0 To DsGrid1.Tables("ITEMDET").Rows.Count - 1
                                            If DsGrid1.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "NI" Then
                                                DsGrid1.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "U"
                                            End If
                                        Next
                                        dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsGrid1)

                                    End If
                                End If

                            End If

                            index = 0
                            Dsmemtype = New DataSet
                            strGrdMemType = ds.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                            Dsmemtype = objTDll.FnXMLToDS(strGrdMemType, "")
                            For index = 0 To Dsmemtype.Tables("ITEMDET").Rows.Count - 1
                                If Dsmemtype.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "NI" Then
                                    Dsmemtype.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "U"
                                End If
                            Next
                            dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(Dsmemtype)

                            ds1 = dsRtn.Copy()
                            ' Here the address XML is read by column name, unlike the positional
                            ' Rows(0)(0) reads on the insert and direct-change paths.
                            strAdds = ds1.Tables("TBLCONTROL").Rows(0)("Address")
                            dsAddRef = objTDll.FnXMLToDS(strAdds, "")
                            strAddRef = objTDll.FnXMLInEltFrmt(dsAddRef)

                            ' An empty result from FnXMLInEltFrmt skips the address save, and
                            ' StrCommitFld then reflects only the master save.
                            If strAddRef <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                                dsAddRef.Tables(0).TableName = "ITEMDET"
                                ' Only rows with STATUS "I" are copied. The single buffer row is
                                ' created at the first such row, and the buffer is serialized
                                ' whenever it holds a row. Tag "NC" is passed so FnAssignAddsToDS
                                ' stamps these rows as it does for new records.
                                dsAdd.Tables.Add("ITEMDET")
                                strAdds = ""
                                For index1 = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For index2 = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If index1 = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(index2).ColumnName)
                                        End If

                                        If dsAddRef.Tables("ITEMDET").Rows(index1).Item("STATUS") = "I" Then
                                            If dsAdd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsAdd.Tables("ITEMDET").NewRow()
                                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsAdd.Tables("ITEMDET").Rows(0)(index2) = dsAddRef.Tables(0).Rows(index1)(index2)
                                        End If
                                    Next

                                    If dsAdd.Tables("ITEMDET").Rows.Count > 0 Then
                                        strAddRef = objTDll.FnXMLInAttrFrmt(dsAdd)
                                        strnew = FnAssignAddsToDS("CUS", Str_Cus_ID, "1", strAddRef, strCrtdDtTime, strCrtdBy, "NC")
                                        strAdds &= strnew
                                    End If

                                Next

                                strAdds = Replace(strAdds, "<NewDataSet>", "")
                                strAdds = Replace(strAdds, "</NewDataSet>", "")
                                strAdds = "<NewDataSet>" & strAdds & "</NewDataSet>"

                                StrAddRet = objadd.FuncSetToDB(strUnqID, strAdds, "N", "")

                                ' After saving, new rows are re-marked "U" in the screen copy.
                                ' Because only "I" rows are saved, a later save of the same screen
                                ' skips them.
                                For index1 = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddRef.Tables("ITEMDET").Rows(index1).Item("STATUS") = "I" Then
                                        dsAddRef.Tables("ITEMDET").Rows(index1).Item("STATUS") = "U"
                                    End If
                                Next

                                strAdds = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = strAdds

                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If

                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            StrRet = objuna.FnInsertUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strCrtdBy, strCrtdDtTime, strScrChangXML)


                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If


                        Else

                            ' A pending record already exists. The master and addresses are saved
                            ' the same way, and the snapshot is updated in place with
                            ' FnUpdateUnAuth.
                            strAprvl = "N"
                            strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), strAprvl, AllowOverride, strOPRTN)

                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            ds1 = dsRtn.Copy()
                            strAdds = ds1.Tables("TBLCONTROL").Rows(0)("Address")
                            dsAddRef = objTDll.FnXMLToDS(strAdds, "")
                            strAddRef = objTDll.FnXMLInEltFrmt(dsAddRef)

                            If strAddRef <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                                dsAddRef.Tables(0).TableName = "ITEMDET"
                                dsAdd.Tables.Add("ITEMDET")
                                strAdds = ""
                                For index1 = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For index2 = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If index1 = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(index2).ColumnName)
                                        End If
                                        If dsAddRef.Tables("ITEMDET").Rows(index1).Item("STATUS") = "I" Then
                                            If dsAdd.Tables("ITEMDET").Rows.Count < 1 Then
                                                dradd = dsAdd.Tables("ITEMDET").NewRow()
                                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                            End If
                                            dsAdd.Tables("ITEMDET").Rows(0)(index2) = dsAddRef.Tables(0).Rows(index1)(index2)
                                        End If
                                    Next
                                    If dsAdd.Tables("ITEMDET").Rows.Count > 0 Then
                                        strAddRef = objTDll.FnXMLInAttrFrmt(dsAdd)
                                        strnew = FnAssignAddsToDS("CUS", Str_Cus_ID, "1", strAddRef, strCrtdDtTime, strCrtdBy, "NC")
                                        strAdds &= strnew
                                    End If

                                Next

                                strAdds = Replace(strAdds, "<NewDataSet>", "")
                                strAdds = Replace(strAdds, "</NewDataSet>", "")
                                strAdds = "<NewDataSet>" & strAdds & "</NewDataSet>"

                                StrAddRet = objadd.FuncSetToDB(strUnqID, strAdds, "N", "")
                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                                For index1 = 0 To dsAddRef.Tables("ITEMDET").Rows.Count - 1
                                    If dsAddRef.Tables("ITEMDET").Rows(index1).Item("STATUS") = "I" Then
                                        dsAddRef.Tables("ITEMDET").Rows(index1).Item("STATUS") = "U"
                                    End If
                                Next

                                strAdds = objTDll.FnXMLInAttrFrmt(dsAddRef)
                                dsRtn.Tables("TBLCONTROL").Rows(0)("Address") = strAdds

                                index = 0
                                DsGrid1 = New DataSet
                                strGrdDetail = ds.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")

                                If strGrdDetail <> "" Then
                                    DsGrid1 = objTDll.FnXMLToDS(strGrdDetail, "")
                                    If DsGrid1.Tables.Count > 0 Then
                                        If DsGrid1.Tables(0).Rows.Count > 0 Then

                                            For index = 0 To DsGrid1.Tables("ITEMDET").Rows.Count - 1
                                                If DsGrid1.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "NI" Then
                                                    DsGrid1.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "U"
                                                End If
                                            Next
                                            dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsGrid1)

                                        End If
                                    End If
                                End If

                                index = 0
                                Dsmemtype = New DataSet
                                strGrdMemType = ds.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")
                                Dsmemtype = objTDll.FnXMLToDS(strGrdMemType, "")
                                For index = 0 To Dsmemtype.Tables("ITEMDET").Rows.Count - 1
                                    If Dsmemtype.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "NI" Then
                                        Dsmemtype.Tables("ITEMDET").Rows(index).Item("GrdRecStatus") = "U"
                                    End If
                                Next
                                dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(Dsmemtype)

                                strScrChangXML = objTDll.FnDSToXML(dsRtn)
                                StrRet = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                                If StrRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If

                        End If

                    End If

                    ' P001 on success; E001 and status "0" otherwise.
                    If StrCommitFld = "-1" Then
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P001", "Process", objTDll.FNReadResource("P001", strlang, "MSG"), "")
                        StrRet(0) = "-1"
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "0"
                    End If

                    ' The commit rule mirrors the insert path, but here the extra step is
                    ' FnUpdateUnAuth with a fresh snapshot of dsRtn.
                    If StrCommitFld = "-1" Then
                        strAppRet = objuna.FnChkApprv(strUnqID, StrMnuId)
                        If strAppRet(0) = "0" Then
                            Dim StrAppRet1(2) As String
                            strScrChangXML = objTDll.FnDSToXML(dsRtn)
                            StrAppRet1 = objuna.FnUpdateUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strScrChangXML, strCrtdBy, strCrtdDtTime)

                            If StrAppRet1(0) <> "-1" Then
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

                ' Draft save: the whole dsRtn is stored as a new draft under the menu, strScrMnVal
                ' and display field. No validation runs first.
                If strOPRTN = "NF" Then

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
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

                ElseIf strOPRTN = "GF" Then

                    ' The draft update under strPKID stores ds, the screen as received, whereas
                    ' the insert above stores dsRtn with ScrMVal and MnuID filled in.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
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

                ElseIf strOPRTN = "A" Then
                    ' Read again from dsRtn, giving the same value as at the top of the method.
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    strtxnflag = "Y"
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)

                    If strAppRet(0) = "1" Then
                        dsinner = New DataSet
                        ' FnApprove's slot 1 is XML whose first cell holds the stored screen and
                        ' whose remaining columns hold approval fields. The stored screen becomes
                        ' dsnew, and the approval fields are stamped on its master row and grids.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                        dsinner = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        dsnew = dsinner.Copy()

                        ' j starts at 1 to skip the screen column. Each value is passed as a
                        ' String, so a DBNull cell fails conversion and aborts the approval with
                        ' an exception.
                        For j = 1 To dssupd.Tables(0).Columns.Count - 1
                            FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(j).ToString(), dssupd.Tables(0).Rows(0)(j), "CUS_tCusMst")
                        Next

                        strret1 = dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml")
                        If strret1 <> "" Then
                            DsGrid1 = objTDll.FnXMLToDS(strret1, "")
                            If DsGrid1.Tables.Count > 0 Then
                                If DsGrid1.Tables(0).Rows.Count > 0 Then

                                    strret1 = objTDll.FnXMLInEltFrmt(DsGrid1)
                                    DsGrid1 = objTDll.FnXMLToDS(strret1, "")
                                    DsGrid1.Tables(0).TableName = "ITEMDET"

                                    For j = 1 To dssupd.Tables(0).Columns.Count - 1
                                        FnAssignToDSApp(DsGrid1, dssupd.Tables(0).Columns(j).ToString(), dssupd.Tables(0).Rows(0)(j), "ITEMDET")
                                    Next
                                    dsnew.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(DsGrid1)
                                End If
                            End If
                        End If

                        strret2 = dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml")

                        If strret2 <> "" Then
                            Dsmemtype = objTDll.FnXMLToDS(strret2, "")
                            strret2 = objTDll.FnXMLInEltFrmt(Dsmemtype)
                            Dsmemtype = objTDll.FnXMLToDS(strret2, "")
                            Dsmemtype.Tables(0).TableName = "ITEMDET"

                            For j = 1 To dssupd.Tables(0).Columns.Count - 1
                                FnAssignToDSApp(Dsmemtype, dssupd.Tables(0).Columns(j).ToString(), dssupd.Tables(0).Rows(0)(j), "ITEMDET")
                            Next
                            dsnew.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(Dsmemtype)
                        End If

                        objdal.ScrXmlSchema = _ScrXmlSchema
                        strUpd = "N"
                        strAprvl = "Y"

                        ' The customer id and auto number come from dsRtn, the screen the approver
                        ' sent, not from the stored snapshot.
                        Str_Cus_ID = dsRtn.Tables(0).Rows(0)("CusId")
                        strAutoNum = dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum")
                        dsdbl = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, CType(dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode"), String)), "")

                        strConstTyp = dsdbl.Tables(0).Rows(0)("ConstType")
                        StrConst = dsnew.Tables("TBLCONTROL").Rows(0)("ShrType")

                        ' This comparison is case-insensitive and lacks "ASNonRep". So "ASNonRep"
                        ' maps to "N" in this branch but to "A" on the insert path.
                        If UCase(StrConst) = "ASREP" _
                        Or UCase(StrConst) = "ASINST" Then
                            StrConst = "A"
                        ElseIf StrConst = "BS" Then
                            StrConst = "B"
                        Else
                            StrConst = "N"
                        End If

                        strNewAcctID = Str_Cus_ID

                        If Str_Cus_ID.Trim <> strNewAcctID.Trim Then

                            dsnew.Tables("TBLCONTROL").Rows(0)("NewCusID") = strNewAcctID.Trim
                            StrMsgParam = objXMLMsg.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = objXMLMsg.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strNewAcctID, "")

                        End If

                        ' Charge rows get the approval date and user only when a charge list is
                        ' present.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")
                        If SelectedItems <> "" Then

                            FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")

                        End If

                        ' Applies the approved snapshot to the master with flags "N" and "Y" and
                        ' the caption XML.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strUpd, strAprvl, strOPRTN, _ScrXmlCaption)
                        ' When the child check reports rows, this adds child-approval messages to
                        ' strLclRet through its ByRef parameter. It reads ds, the screen as
                        ' received.
                        FnChkChildApproval(strUnqID, ds, strLclRet)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        ' Any failure so far rolls back here and returns at once. Slot 0 keeps the
                        ' failing status, and the DAL's message text becomes strerrmsg, which slot
                        ' 1 carries inside the screen XML. strtxnflag is cleared first so Finally
                        ' does not roll back again.
                        If StrCommitFld = "0" Then

                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet

                        End If

                        ' The pending record is removed only after the master update has
                        ' succeeded.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If

                        ' The addresses come from the approved snapshot in dsnew.
                        If strLclRet(0) = "-1" Then
                            ds1 = dsnew.Copy()
                            strAddRef = ds1.Tables("TBLCONTROL").Rows(0)(0)
                            If strAddRef <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                                strAddRef = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(strAddRef, "")
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow()
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)
                                stradd = ""
                                For index1 = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For index2 = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If index1 = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(index2).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0)(index2) = dsAddRef.Tables(0).Rows(index1)(index2)
                                    Next
                                    ' Approval fields are stamped once, on the first pass. Because
                                    ' the same buffer row is reused, they remain in every later
                                    ' fragment as well.
                                    If index1 = 0 Then
                                        For k = 1 To dssupd.Tables(0).Columns.Count - 1
                                            FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(k).ToString(), dssupd.Tables(0).Rows(0)(k), "ITEMDET")  ''''For a/c opening approval list updation
                                        Next
                                    End If
                                    strAddRef = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    strnew = FnAssignAddsToDS("CUS", Str_Cus_ID, "1", strAddRef, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd &= strnew
                                Next

                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"

                                ' Saved with flags "Y" and "A".
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If

                            End If

                        End If

                        ' P003 on success, E001 on failure.
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If

                    ElseIf strAppRet(0) = "2" Then
                        strMsgID = "P014"
                    ElseIf strAppRet(0) = "3" Then
                        strMsgID = "P007"
                        StrCommitFld = "0"
                    ElseIf strAppRet(0) = "4" Then

                        ' For status "4", the children are checked against the screen. On failure
                        ' this block rolls back and clears strtxnflag, and the common step below
                        ' also takes its rollback branch because StrCommitFld is "0".
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)

                        If strLclRet(0) <> "-1" Then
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

                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            ' V040 is chosen once the check has passed, whatever the pending
                            ' delete returned.
                            strMsgID = "V040"
                        End If

                    ElseIf strAppRet(0) = "5" Then
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If
                    ' An empty strMsgID leaves strerrmsg unchanged; otherwise the resource text
                    ' for the code is appended.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    End If
                    ' Commits or rolls back according to the collected flag, and slot 0 becomes
                    ' "-1" or "0" to match.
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

                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    strtxnflag = "Y"

                    Dim StrRejRet() As String
                    StrRejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)

                    If StrRejRet(0) = "-1" Then
                        Dim UpdSAMInfo As String, UpdCondn As String

                        UpdSAMInfo = "R"
                        UpdCondn = "N"
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, UpdSAMInfo, UpdCondn, strOPRTN, "")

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
                        ' A failed FnReject passes its own status back in slot 0, and the
                        ' transaction is rolled back.
                        StrCommitFld = "0"
                        StrRet(0) = StrRejRet(0)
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

                ' Every branch that reaches this point gets the final screen XML, including all
                ' messages, in slot 1.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                ' strtxnflag is still "Y" only when an exception left a transaction open, because
                ' the commit and rollback paths clear it.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If

                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function


        ''' <summary>
        ''' Runs the child-approval check for the customer's share account and turns each reported
        ''' problem into an error message. Results come back through the ByRef strLclRet: when the
        ''' DAL returns "0", slot 0 becomes "0" and slot 1 holds the collected messages. Callers
        ''' ignore the function's own return value.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()

            Dim count As Integer
            Dim idx As Integer, BusnsDt As String, StrRet() As String
            Dim Message As String

            Try
                StrRet = New String(2) {}
                ' The business date comes from the event variables. Branch, product and account
                ' come from ds, so the screen must have row 0 of CUS_tShrAcctMst with PrdID and
                ' AcctID.
                BusnsDt = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' This also overwrites the shared fields StrBrId and strPrdId.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0)("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")


                Dim AcctID As String = ds.Tables("CUS_tShrAcctMst").Rows(0)("AcctID")


                StrRet = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, AcctID, BusnsDt)

                ' When the caller's update has already failed, its message text seeds strerrmsg so
                ' the child messages are appended after it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                Dim selparam As New DataSet

                ' Each returned row carries ERRORNO and VALUE. The resource text for ERRORNO is
                ' filled in with VALUE and appended as an ERROR message. With no rows, count is
                ' -1, the loop does not run, and strLclRet stays as it was.
                If StrRet(0) = "0" Then


                    selparam = objTDll.FnXMLToDS(StrRet(1), "")

                    count = selparam.Tables(0).Rows.Count - 1

                    For idx = 0 To count

                        strLclRet(0) = StrRet(0)
                        strerrmsg1 = objTDll.FNReadResource(selparam.Tables(0).Rows(idx)("ERRORNO"), strlang, "MSG")

                        Message = objXMLMsg.FnAssgnMsgParam(selparam.Tables(0).Rows(idx)("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, selparam.Tables(0).Rows(idx)("ERRORNO"), "ERROR", Message, "")
                        strLclRet(1) = strerrmsg

                    Next


                End If


            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Loads a customer into the screen according to the operation tag. "M" and "V" read the
        ''' master, and "M" prefers a pending version when one exists. "N" prepares a new record
        ''' with a previewed number, "G" loads a draft, "U" a pending record, and "H" a record
        ''' through FuncSAM_sSelCust_H. Control settings are rebuilt after most loads. Only a
        ''' connection is opened, never a transaction.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim descds As DataTable, dsfamily As DataTable, dspass As DataTable
                Dim structype As String, strclcode() As String
                Dim DsSbdt As DataSet, dsmem As DataSet, dsrecur As DataSet, dsAdres As DataSet, dstran As DataSet

                ' ds keeps the screen as sent; the "V" branch validates ds, while dsRtn is the set
                ' that gets loaded and returned.
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' The record key comes from the first screen table, with BrId and CusID joined as
                ' "BrId|CusID" for the pending-record lookups.
                StrBrId = dsRtn.Tables(0).Rows(0)("BrId")
                strCusId = dsRtn.Tables(0).Rows(0)("CusID")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables(0).Rows(0)("BrId") + "|" + dsRtn.Tables(0).Rows(0)("CusID")
                strTblName = dsRtn.Tables(0).TableName

                dsRtn.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                dsRtn.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
                StrDispFld = dsRtn.Tables("CUS_tCusMst").Rows(0)("MemLName")
                ' AcctCyID comes from the branch currency event variable, evBrCyId.
                dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("AcctCyID") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrCyId")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' "M" loads for change: key validation, an existence check, then the pending
                ' version when one exists, otherwise the master.
                If strOPRTN = "M" Then

                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' A key failure returns the strLclRet field with status "1" and the
                    ' validator's XML.
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If Ret(0) = "0" Then
                        strLclRet(1) = Ret(1)
                        strLclRet(0) = "1"
                        Return strLclRet
                    End If

                    If Ret(0) = "-1" Then
                        ' A failed FnChkExists likewise returns status "1" with its own text.
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            strLclRet(1) = strLclRet(1)
                            strLclRet(0) = "1"
                            Return strLclRet
                        End If
                        If strLclRet(0) = "-1" Then
                            Dim dsansrd As New DataSet
                            ' FnFetchFrmUnAuth picks the source. "6" only appends message P010,
                            ' "0" loads the approved master tables, and any other status loads the
                            ' pending snapshot in place of dsRtn.
                            strLclRet = objuna.FnFetchFrmUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) = "6" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", objTDll.FNReadResource("P010", strlang, "MSG"), "")

                            ElseIf strLclRet(0) <> "0" Then
                                ' The pending screen XML sits in the first cell of the first row.
                                dsreturn = objTDll.FnXMLToDS(strLclRet(1), "")
                                dsRtn = objTDll.FnXMLToDS(dsreturn.Tables(0).Rows(0)(0), "")


                                ' Fills record-status event variables for the screen. This call
                                ' passes "N", "N"; the master path below passes "Y", "N".
                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                                Dim DsApp As New DataSet
                                ' Status columns from the master override the event variables.
                                ' AcctStat is copied only on this pending path.
                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                If StrRetLcl(0) = "-1" Then
                                    DsApp = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsApp.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsApp.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsApp.Tables(0).Rows(0)("LstModDt"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecAcctStatus", DsApp.Tables(0).Rows(0)("AcctStat"))
                                End If

                                StrRet(0) = "-1"
                                ' FntaskMember rebuilds TBLOMTASK from scratch, so it has to run
                                ' before Fntask, which only appends rows. A CustomerType other
                                ' than these two leaves the table as loaded, and Fntask appends to
                                ' it.
                                If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                    FntaskMember(dsRtn, "Mem")
                                ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                    FntaskMember(dsRtn, "NonMem")
                                End If

                                Fntask(dsRtn)

                            Else
                                ' Master load: each table found in DsSel replaces its counterpart
                                ' in dsRtn, and the child tables become grid XML.
                                DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelCusDetl(strUnqID, StrBrId, strCusId), "")
                                If DsSel.Tables.Contains("CUS_tCusMst") = True Then
                                    If DsSel.Tables("CUS_tCusMst").Rows.Count > 0 Then
                                        ' Copies DsSel.Tables(0), so the DAL must return
                                        ' CUS_tCusMst as its first table.
                                        descds = DsSel.Tables(0).Copy
                                        ' Removing and then adding puts the replaced table at the
                                        ' end of dsRtn.Tables, which changes which table Tables(0)
                                        ' refers to afterwards.
                                        dsRtn.Tables.Remove("CUS_tCusMst")
                                        dsRtn.Tables.Add(descds)

                                        If DsSel.Tables.Contains("CUS_tShrAcctMst") = True Then
                                            If DsSel.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                                                descds = DsSel.Tables("CUS_tShrAcctMst").Copy
                                                dsRtn.Tables.Remove("CUS_tShrAcctMst")
                                                dsRtn.Tables.Add(descds)

                                                ' ShrType is copied only when the share-account row
                                                ' exists.
                                                dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = DsSel.Tables("TBLCONTROL").Rows(0)("ShrType")
                                            End If
                                        End If

                                        ' Dependents become the detail grid, with the table named
                                        ' ITEMDET and serialized in attribute form.
                                        If DsSel.Tables.Contains("CUS_tDependentDetl") = True Then
                                            dsfamily = DsSel.Tables("CUS_tDependentDetl").Copy
                                            dsnew = New DataSet
                                            dsnew.Tables.Add(dsfamily)
                                            dsnew.Tables(0).TableName = "ITEMDET"
                                            dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew)
                                        End If
                                        ' dss is reset so that, without a CUS_tMemSubmittedId
                                        ' table, the member-type grid gets the XML of an empty
                                        ' DataSet rather than an older grid.
                                        dss = New DataSet
                                        dss = New DataSet
                                        If DsSel.Tables.Contains("CUS_tMemSubmittedId") = True Then
                                            dsfamily = DsSel.Tables("CUS_tMemSubmittedId").Copy
                                            dss.Tables.Add(dsfamily)
                                            dss.Tables(0).TableName = "ITEMDET"
                                        End If

                                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = DsSel.Tables("TBLCONTROL").Rows(0)("Constype")
                                        dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum") = DsSel.Tables("TBLCONTROL").Rows(0)("Autonum")
                                        DsSbdt = New DataSet
                                        ' Fetches addresses for purpose "CUS"; on a "-1" status
                                        ' they are serialized into TBLCONTROL.ADDRESS.
                                        strclcode = objadd.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                                        If strclcode(0) = "-1" Then
                                            DsSbdt = New DataSet
                                            DsSbdt = objTDll.FnXMLToDS(strclcode(1), "")
                                            dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(DsSbdt)

                                        End If

                                        If DsSel.Tables.Contains("CUS_tAcctCharges") = True Then
                                            If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                                dspass = DsSel.Tables("CUS_tAcctCharges").Copy
                                                dsRtn.Tables.Remove("CUS_tAcctCharges")
                                                dsRtn.Tables.Add(dspass)

                                            End If
                                        End If

                                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                        Dim DsApp As New DataSet
                                        StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                        If StrRetLcl(0) = "-1" Then
                                            DsApp = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsApp.Tables(0).Rows(0)("SendToEdit"))
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsApp.Tables(0).Rows(0)("LstModBy"))
                                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsApp.Tables(0).Rows(0)("LstModDt"))
                                        End If
                                        StrRet(0) = "-1"
                                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                            ' "AM" keeps the member controls editable and makes
                                            ' Fntask add an editable TXTPrdID row first.
                                            FntaskMember(dsRtn, "Mem", "AM")
                                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                            FntaskMember(dsRtn, "NonMem")
                                        End If
                                        Fntask(dsRtn, "AM")
                                    End If
                                Else
                                    ' When the result has no CUS_tCusMst table at all, the call
                                    ' returns V017 with status "0".
                                    StrRet(0) = "0"
                                    strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V017", "PROCESS", objTDll.FNReadResource("V017", strlang, "MSG"), "")
                                End If
                            End If

                            ' Descriptions for branch and customer. BrName and CustomerName are
                            ' renamed to DBrId and DCusId, added to CUS_tCusMst when missing, and
                            ' copied into row 0.
                            RetDesc = objdal.FnGetDescFld(strUnqID, StrBrId, strCusId)
                            If RetDesc(0) = "-1" Then

                                dsDesc = objTDll.FnXMLToDS(RetDesc(1), "")
                                dsDesc.Tables(0).TableName = "CUS_tCusMst"

                                dsDesc.Tables("CUS_tCusMst").Columns("BrName").ColumnName = "DBrId"
                                dsDesc.Tables("CUS_tCusMst").Columns("CustomerName").ColumnName = "DCusId"

                                If dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") = False Then
                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                                End If

                                If dsRtn.Tables("CUS_tCusMst").Columns.Contains("DCusId") = False Then
                                    dsRtn.Tables("CUS_tCusMst").Columns.Add("DCusId")
                                End If

                                dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tCusMst").Rows(0)("DBrId")
                                dsRtn.Tables("CUS_tCusMst").Rows(0)("DCusId") = dsDesc.Tables("CUS_tCusMst").Rows(0)("DCusId")

                            End If
                        End If

                    End If

                ElseIf strOPRTN = "N" Then
                    ' New-record path. After key validation, the next "Cus" sequence value is
                    ' shown in AutoNum and CusID is set to "0". FnGetAutoNum reads the next value
                    ' without calling SetNextValue; the id that is finally saved comes from
                    ' FnSetAutoNum in FnSetToDB.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                    If Ret(0) = "0" Then
                        StrRet(0) = "0"
                        StrRet(1) = Ret(1)
                        Return StrRet
                    End If

                    If Ret(0) = "-1" Then
                        dsRtn.Tables("TBLCONTROL").Rows(0)("AutoNum") = FnGetAutoNum(strUnqID, "Cus", "")
                        dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID") = "0"
                    End If
                    ' Only the branch description is filled for a new record.
                    RetDesc = objdal.FnGetDescFldBr(strUnqID, StrBrId)
                    If RetDesc(0) = "-1" Then

                        dsDesc = objTDll.FnXMLToDS(RetDesc(1), "")
                        dsDesc.Tables(0).TableName = "CUS_tCusMst"

                        dsDesc.Tables("CUS_tCusMst").Columns("BrName").ColumnName = "DBrId"

                        If dsRtn.Tables("CUS_tCusMst").Columns.Contains("DBrId") = False Then
                            dsRtn.Tables("CUS_tCusMst").Columns.Add("DBrId")
                        End If

                        dsRtn.Tables("CUS_tCusMst").Rows(0)("DBrId") = dsDesc.Tables("CUS_tCusMst").Rows(0)("DBrId")

                    End If
                    StrRet(0) = "-1"

                ElseIf strOPRTN = "G" Then

                    ' Draft load: the first cell of the returned XML holds the stored screen,
                    ' which replaces dsRtn. HDU_PK_ID is restored so a later save can update or
                    ' delete the same draft.
                    strLclRet = objdraft.FnGetDraft(strUnqID, strPKID)

                    dsdraft = objTDll.FnXMLToDS(strLclRet(1), "")

                    ' The draft XML must parse to at least one table; when that table has no rows,
                    ' the branch loads nothing.
                    If dsdraft.Tables(0).Rows.Count > 0 Then

                        dsdraft = objTDll.FnXMLToDS(dsdraft.Tables(0).Rows(0)(0), "")
                        dsRtn = dsdraft.Copy
                        dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                        ' ConstypeHdn "Individual" selects the "I" layout; any other value,
                        ' including an empty one, selects "O".
                        If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                            structype = "I"
                        Else
                            structype = "O"
                        End If
                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        ' Passing "G" as the mode keeps the controls editable, because only "U"
                        ' and "H" become read-only.
                        Fntask(dsRtn, strOPRTN, structype)
                        StrRet(0) = "-1"
                    End If

                ElseIf strOPRTN = "U" Then

                    ' Pending-record load by strPKID, where the first cell holds the stored
                    ' screen. Mode "U" makes Fntask, and FntaskMember for members, produce
                    ' read-only settings.
                    strLclRet = objuna.FnGETUnAuth(strUnqID, strPKID)

                    dss = objTDll.FnXMLToDS(strLclRet(1), "")


                    dsRtn = objTDll.FnXMLToDS(dss.Tables(0).Rows(0)(0), "")
                    dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID") = strPKID
                    If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                        structype = "I"
                    Else
                        structype = "O"
                    End If
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        ''''Perosnal A/c table updation
                        FntaskMember(dsRtn, "Mem", strOPRTN)

                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    Fntask(dsRtn, strOPRTN, structype)


                    ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "N", "N")
                    Dim DsApp As New DataSet

                    StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                    If StrRetLcl(0) = "-1" Then
                        DsApp = objTDll.FnXMLToDS(StrRetLcl(1), "")
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsApp.Tables(0).Rows(0)("SendToEdit"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsApp.Tables(0).Rows(0)("LstModBy"))
                        objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsApp.Tables(0).Rows(0)("LstModDt"))
                    End If
                    StrRet(0) = "-1"

                ElseIf strOPRTN = "H" Then

                    ' This lookup returns a DataSet directly, and the name of its first table
                    ' shows whether a record came back.
                    DsSel = objdal.FuncSAM_sSelCust_H(strUnqID, strPKID)

                    If DsSel.Tables(0).TableName = "CUS_tCusMst" Then
                        dsmem = New DataSet
                        dsrecur = New DataSet

                        descds = DsSel.Tables(0).Copy()
                        dsRtn.Tables.Remove("CUS_tCusMst")
                        dsRtn.Tables.Add(descds)

                        ' Unlike the master path, CUS_tShrAcctMst and CUS_tMemSubmittedId are
                        ' copied here without first checking that they exist.
                        descds = DsSel.Tables("CUS_tShrAcctMst").Copy()
                        dsRtn.Tables.Remove("CUS_tShrAcctMst")
                        dsRtn.Tables.Add(descds)

                        If DsSel.Tables.Contains("CUS_tDependentDetl") = True Then
                            dsfamily = DsSel.Tables("CUS_tDependentDetl").Copy
                            dsmem.Tables.Add(dsfamily)
                            dsmem.Tables(0).TableName = "ITEMDET"
                            dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsmem)
                        End If
                        dss = New DataSet
                        dsfamily = DsSel.Tables("CUS_tMemSubmittedId").Copy
                        dss.Tables.Add(dsfamily)
                        dss.Tables(0).TableName = "ITEMDET"
                        dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)
                        dsAdres = New DataSet
                        strclcode = objadd.FuncFetchAddDetail(strUnqID, strCusId, "CUS", "")
                        If strclcode(0) = "-1" Then
                            dsAdres = New DataSet
                            dsAdres = objTDll.FnXMLToDS(strclcode(1), "")
                            dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAdres)

                        End If

                        If DsSel.Tables.Contains("CUS_tAcctCharges") = True Then
                            If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                dspass = DsSel.Tables("CUS_tAcctCharges").Copy
                                dsRtn.Tables.Remove("CUS_tAcctCharges")
                                dsRtn.Tables.Add(dspass)

                            End If
                        End If
                        ''''''For Constitution
                        dstran = New DataSet
                        ' The constitution type comes from a lookup on ConstCode, and "Individual"
                        ' selects the "I" layout.
                        strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode"))
                        dstran = objTDll.FnXMLToDS(strLclRet(1), "")
                        If dstran.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            structype = "I"
                        Else
                            structype = "O"
                        End If

                        ''''''For Constitution

                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem", strOPRTN)
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If


                        ' Mode "H" gives read-only settings.
                        Fntask(dsRtn, strOPRTN, structype)

                        ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                        Dim DsApp As New DataSet
                        StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                        If StrRetLcl(0) = "-1" Then
                            DsApp = objTDll.FnXMLToDS(StrRetLcl(1), "")
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsApp.Tables(0).Rows(0)("SendToEdit"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsApp.Tables(0).Rows(0)("LstModBy"))
                            objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsApp.Tables(0).Rows(0)("LstModDt"))
                        End If


                        StrRet(0) = "-1"
                    End If
                ElseIf strOPRTN = "V" Then

                    ' View path. Key validation runs on ds, the screen as received, while the
                    ' existence check runs on dsRtn. Both failures return at once, with status "0"
                    ' and "1" respectively.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Ret = objBL.FnKeyvaldtn(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg))
                    If Ret(0) = "0" Then
                        StrRet(0) = Ret(0)
                        StrRet(1) = Ret(1)
                        Return StrRet
                    ElseIf Ret(0) = "-1" Then
                        strLclRet = objBL.FnChkExists(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg))
                        If strLclRet(0) = "0" Then
                            StrRet(1) = strLclRet(1)
                            StrRet(0) = "1"
                            Return StrRet
                        End If


                        ' Master load as in the "M" path, but without a pending-record check.
                        DsSel = objTDll.FnXMLToDS(objdal.FuncCUS_sSelCusDetl(strUnqID, StrBrId, strCusId), "")
                        If DsSel.Tables.Contains("CUS_tCusMst") = True Then
                            If DsSel.Tables("CUS_tCusMst").Rows.Count > 0 Then
                                descds = DsSel.Tables(0).Copy
                                dsRtn.Tables.Remove("CUS_tCusMst")
                                dsRtn.Tables.Add(descds)
                                If DsSel.Tables.Contains("CUS_tShrAcctMst") = True Then
                                    If DsSel.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                                        descds = DsSel.Tables("CUS_tShrAcctMst").Copy
                                        dsRtn.Tables.Remove("CUS_tShrAcctMst")
                                        dsRtn.Tables.Add(descds)
                                    End If
                                End If
                                If DsSel.Tables.Contains("CUS_tDependentDetl") = True Then
                                    dsfamily = DsSel.Tables("CUS_tDependentDetl").Copy
                                    dsnew = New DataSet
                                    dsnew.Tables.Add(dsfamily)
                                    dsnew.Tables(0).TableName = "ITEMDET"
                                    dsRtn.Tables("CUS_tGeneral").Rows(0)("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(dsnew)
                                End If
                                dsfamily = DsSel.Tables("CUS_tMemSubmittedId").Copy
                                dss = New DataSet
                                dss.Tables.Add(dsfamily)
                                dss.Tables(0).TableName = "ITEMDET"
                                dsRtn.Tables("CUS_tMemTypes").Rows(0)("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dss)

                                If DsSel.Tables.Contains("CUS_tAcctCharges") = True Then
                                    If DsSel.Tables("CUS_tAcctCharges").Rows.Count > 0 Then
                                        dspass = DsSel.Tables("CUS_tAcctCharges").Copy
                                        dsRtn.Tables.Remove("CUS_tAcctCharges")
                                        dsRtn.Tables.Add(dspass)

                                    End If

                                End If


                                dsAdres = New DataSet
                                ' Addresses here come from FuncViewAddDetail rather than
                                ' FuncFetchAddDetail. No Fntask or FntaskMember call follows, so
                                ' TBLOMTASK stays as the screen sent it.
                                strclcode = objadd.FuncViewAddDetail(strUnqID, strCusId, "CUS", "")
                                If strclcode(0) = "-1" Then
                                    dsAdres = New DataSet
                                    dsAdres = objTDll.FnXMLToDS(strclcode(1), "")
                                    dsRtn.Tables("TBLCONTROL").Rows(0)("ADDRESS") = objTDll.FnXMLInAttrFrmt(dsAdres)

                                End If

                                ObjWELNONO.FnReturnRecStatusEnt(strUnqID, strlang, StrMnuId, strScrMnVal, ColnEntVar, strOPRTN, StrOprBrId, "Y", "N")
                                Dim DsApp As New DataSet

                                StrRetLcl = objdal.FnFetchRecStatus(strUnqID, StrBrId, strCusId)
                                If StrRetLcl(0) = "-1" Then
                                    DsApp = objTDll.FnXMLToDS(StrRetLcl(1), "")
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evRecModifiedStatus", DsApp.Tables(0).Rows(0)("SendToEdit"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedBy", DsApp.Tables(0).Rows(0)("LstModBy"))
                                    objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evModifiedDate", DsApp.Tables(0).Rows(0)("LstModDt"))
                                End If

                                StrRet(0) = "-1"
                            End If
                        Else
                            ' P019 when the result has no CUS_tCusMst table.
                            StrRet(0) = "0"
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P019", "PROCESS", objTDll.FNReadResource("P019", strlang, "MSG"), "")

                        End If
                    End If

                End If

                ' Every branch that reaches the end sets evTaskName to "ChkLstBoxLoad"; early
                ' returns skip this step.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")

                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return StrRet
            Catch
                Throw

            Finally
                ' Only a connection was opened, so closing it is the only cleanup needed.
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Deletes a customer inside one transaction. It checks the approval state, checks child
        ''' records when FnCusMstAppChk returns "-1", removes pending records, then deletes the
        ''' master. It works on the field ds rather than dsRtn and returns StrRetLcl, whose slot 0
        ''' is "-1" after a commit and "0" after a rollback.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Dim bTrans As Boolean
            Try
                Dim dsres As DataSet, strAppChk As String, strValMsg As String
                Dim StrRet(), StrRetLcl() As String
                StrRet = New String(2) {}
                StrRetLcl = New String(2) {}
                StrRet(0) = "-1" : StrRetLcl(0) = "-1"
                dsres = New DataSet
                strAppChk = "-1"
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' BrId, CusID and the key come from ds as parsed by FnAssgnEvToStr.
                StrBrId = ds.Tables(0).Rows(0)("BrId")
                strCusId = ds.Tables(0).Rows(0)("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = ds.Tables(0).Rows(0)("BrId") + "|" + ds.Tables(0).Rows(0)("CusID")
                strTblName = ds.Tables(0).TableName

                ds.Tables("TBLCONTROL").Rows(0)("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0)("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0)("MemLName")
                ' ds is parsed a second time with the schema and serialized into strXml, which
                ' FnDelCusMst receives.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                ' bTrans marks an open transaction, and Finally rolls back when an exception
                ' leaves it True.
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)

                bTrans = True
                ' "-1" leads to the child-record check; any other result skips that check and
                ' deletes straight away.
                strAppChk = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)

                If strAppChk = "-1" Then
                    ' A non-"-1" result lists blocking child records, and each becomes a
                    ' VALIDATION message. The flag is set to "0", so the transaction rolls back.
                    StrRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)

                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If StrRet(0) <> "-1" Then


                        dsres = objTDll.FnXMLToDS(StrRet(1), "")
                        For IntVald = 0 To dsres.Tables(0).Rows.Count - 1
                            Dim strMessage As String = objTDll.FNReadResource(dsres.Tables(0).Rows(IntVald)("ERRORNO"), strlang, "MSG")

                            strValMsg = objXMLMsg.FnAssgnMsgParam(CStr(dsres.Tables(0).Rows(IntVald)("VALUE")), strMessage)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsres.Tables(0).Rows(IntVald)("ERRORNO"), "VALIDATION", strValMsg, "")
                            StrRet(0) = "0"
                            ' Slot 1 is rebuilt on every pass, so after the loop it holds all the
                            ' messages.
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next

                    Else
                        ' Pending records for this key are removed first; the master delete
                        ' follows only if that removal returned "-1".
                        StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                        If StrRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrRet(0) = "-1" Then
                            StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If StrRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            If StrRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                StrRet(0) = "-1"
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                ' A failed master delete returns its own message text in slot 1,
                                ' which becomes strerrmsg.
                                strerrmsg = StrRet(1)
                                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            ' A failed removal of pending records gives E001 and status "1". Even
                            ' so, the method returns "0" in slot 0, because the flag forces a
                            ' rollback.
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            StrRet(0) = "1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If
                    End If
                Else
                    StrRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)
                    If StrRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    If StrRet(0) = "-1" Then

                        StrRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                        If StrRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        If StrRet(0) = "-1" Then

                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            StrRet(0) = "-1"
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = StrRet(1)
                            StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        StrRet(0) = "1"
                        StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

                ' The returned status depends only on StrCommitFld. A "1" or "0" in StrRet(0)
                ' comes back as "0" because both paths also set the flag to "0".
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    bTrans = False
                    StrRetLcl(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    bTrans = False
                    StrRetLcl(0) = "0"
                End If

                StrRetLcl(1) = StrRet(1)
                Return StrRetLcl

            Catch
                Throw
            Finally
                If bTrans = True Then objtxn.FuncRollbackTransaction(strUnqID)
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim param As New Collection
                Dim Pvalue As New Collection
                Dim dsItems As New DataSet

                ' ds receives the screen, and only its CUS_tShrAcctMst table is read here.
                FnAssgnEvToStr(strxml, ColnEntVar, ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                If strPurpose = "LCharge" Then
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") = True Then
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
                    ' Parameter names and values are matched by position across the two
                    ' collections.
                    param.Add("@P_PrdID")
                    Pvalue.Add(strPrdId)
                End If

                ' FuncInitComp runs before each lookup.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, Pvalue, param)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)

                Return FnRtnListItem

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Handles server-side events for three controls. TXTConstCode validates the constitution,
        ''' CBOCustomerType rebuilds the control settings, and TXTPrdID validates the product and
        ''' loads its share details and charge list. It returns the strLclRet field with a status
        ''' and the screen XML; an event for any other control only re-serializes the screen.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim strUIRet(2) As String
                Dim dstran As New DataSet
                ' Slot 0 starts at "-1", and only a failed lookup sets it to "0".
                strLclRet(0) = "-1"
                Dim dspass As DataSet
                Dim structype As String
                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0)("BrID")
                ' Row 0 of CUS_tShrAcctMst and its PrdID must exist, because they are read for
                ' every control.
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0)("CusID")
                Dim ConstCode = dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                ' The check runs only for TXTConstCode and only when the code is non-empty.
                If ConstCode <> "" And ctrlname = "TXTConstCode" Then
                    strLclRet = objdalcom.FuncIsValidConstitution(strUnqID, ConstCode)

                    If strLclRet(0) = "-1" Then
                        dstran = objTDll.FnXMLToDS(strLclRet(1), "")
                        If dstran.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            structype = "I"
                        Else
                            structype = "O"
                        End If
                        ' ConstypeHdn stores the looked-up type, so the TXTPrdID handler and later
                        ' loads can choose the layout without another lookup.
                        dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = dstran.Tables(0).Rows(0)("ConstType")

                        If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                            FntaskMember(dsRtn, "NonMem")
                        End If
                        Fntask(dsRtn, , structype)
                    Else
                        ' An invalid constitution gives message V002 with the ConstCode caption
                        ' and slot 0 "0".
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = objXMLMsg.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        Dim strerrmsg2 As String
                        strerrmsg2 = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strerrmsg2, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If

                If ctrlname = "CBOCustomerType" Then
                    If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")
                    End If
                    ' A customer-type change always uses the "I" layout, whatever the
                    ' constitution.
                    Fntask(dsRtn, , "I")
                End If
                If strPrdId <> "" And ctrlname = "TXTPrdID" Then
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)


                    If strLclRet(0) = "-1" Then
                        ''''''LOADING THE SHARE TYPE USING PRODUCT
                        dspass = New DataSet

                        ' The product lookup supplies WhetherRepatriate, which FntaskMember tests
                        ' for "Yes", and ShrType, which FnSetToDB maps to "A", "B" or "N". It
                        ' therefore runs before the control settings are rebuilt.
                        dspass = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("PrdID")), "")
                        If dspass.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = dspass.Tables(0).Rows(0)("HasRepatriate")

                            dsRtn.Tables("TBLCONTROL").Rows(0)("ShrType") = dspass.Tables(0).Rows(0)("PrdShrtDesc")
                            If dsRtn.Tables("TBLCONTROL").Rows(0)("ConstypeHdn") = "Individual" Then
                                structype = "I"
                            Else
                                structype = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0)("CustomerType") = "Non Member" Then
                                FntaskMember(dsRtn, "NonMem")
                            End If
                            Fntask(dsRtn, , structype)

                        End If
                        ' The product's charge ids replace ChargeId as a pipe-separated list with
                        ' no trailing pipe. Rows C1, C2 and C3 give "C1|C2|C3".
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)
                        ' strChargeID(0) is a string compared with the number -1, so the
                        ' comparison converts it to a number.
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            ' Cleared first so the new list replaces the previous selection
                            ' instead of extending it.
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") = ""
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0)("ChargeId") += dsChrgTmp.Tables(0).Rows(inti)("ChargeID") + "|"
                                End If
                            Next
                        End If
                        ' Slot 0 is "-1" even when the share-type lookup returned no tables.
                        strLclRet(0) = "-1"
                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = objXMLMsg.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        Dim strerrmsg2 As String
                        strerrmsg2 = objXMLMsg.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strerrmsg2, "")
                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If

                ' Slot 1 always ends as the screen XML, which also holds any messages slot 1
                ' carried before.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)

                Return strLclRet
            Catch
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Appends TBLOMTASK rows for the personal and dependent controls. "U" and "H" become
        ''' "ReadOnly". Each control gets enable, visible, read-only and row-hide flags from the
        ''' mode and from strCons, which is "I" or anything else. The passed DataSet is changed in
        ''' place, and callers ignore the return value.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                Dim status As Boolean
                status = False
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "AM" Then
                    ' "AM" adds an editable TXTPrdID row first, then continues with the editable
                    ' layout because "AM" is not "ReadOnly".
                    FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
                End If
                If strmode <> "ReadOnly" Then
                    ' Editable "I" layout: the controls are enabled, visible and writable.
                    If strCons = "I" Then
                        FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)

                        FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                    Else
                        ' Editable non-"I" layout: the same controls are disabled and hidden,
                        ' along with their rows.
                        FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)

                        FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)

                    End If

                Else
                    If strCons = "I" Then
                        ' Read-only "I" layout: the controls are visible but disabled and
                        ' read-only.
                        FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)

                        FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)
                    Else
                        ' Read-only non-"I" layout: the controls are hidden and read-only, with
                        ' their rows hidden.
                        FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)

                        FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                        FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)
                    End If
                End If


            Catch ex As Exception
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Rebuilds TBLOMTASK and adds rows for the member-account controls. "Mem" shows them,
        ''' "NonMem" hides them, and any other value adds no rows. Because the table is recreated,
        ''' callers run this before Fntask.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim colm As DataColumnCollection
                Dim dr As DataRow
                Dim status As Boolean, flagSoExec As String
                status = False

                ' Remove throws ArgumentException when the DataSet has no TBLOMTASK table, so the
                ' screen must always carry that table.
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                ' This blank row stays at index 0, and FnTaskGroup with IsNewDataRow True appends
                ' after it. On the first call Rows.Count is 1, so i becomes 1 and a new row is
                ' added at index 1.
                dr = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(dr)
                colm = ds.Tables("TBLOMTASK").Columns
                With colm
                    .Add("CTLID", System.Type.GetType("System.String"))
                    .Add("ENABLE", System.Type.GetType("System.String"))
                    .Add("VISIBLE", System.Type.GetType("System.String"))
                    .Add("READONLY", System.Type.GetType("System.String"))
                    .Add("ROWHIDE", System.Type.GetType("System.String"))
                    .Add("CLEARCTL", System.Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", System.Type.GetType("System.String"))

                End With

                flagSoExec = ""


                If strCusType = "Mem" Then
                    flagSoExec = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    flagSoExec = "HideMemDet"
                Else
                    flagSoExec = ""
                End If


                ' "U" and "H" both give the read-only set here; "AM" and all other modes give the
                ' editable set.
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If flagSoExec = "ShowMemDet" Then
                    If strmode = "ReadOnly" Then
                        ' Read-only member layout: the member controls are visible but disabled,
                        ' and LBLAcctID and CBOWhetherRepatriate are also read-only.
                        FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                        ' WhetherRepatriate must exist on share-account row 0. "Yes" shows the
                        ' repatriation and constituent controls; any other value hides them and
                        ' their rows.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                        Else
                            FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                        End If

                    Else
                        ' Editable member layout; LBLAcctID and CBOWhetherRepatriate stay
                        ' read-only.
                        FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                        FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                        FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0)("WhetherRepatriate") = "Yes" Then
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                        Else
                            FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                            FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                        End If
                    End If
                ElseIf flagSoExec = "HideMemDet" Then
                    ' Non-member layout: the member-account controls and their rows are hidden.
                    FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                    FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                    FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
                End If
            Catch ex As Exception

                Throw
            End Try
        End Function
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Val As String)
                _ScrXmlSchema = Val
            End Set
        End Property
        Public Property ScrXmlCaption() As String
            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Val As String)
                _ScrXmlCaption = Val
            End Set
        End Property
        ''' <summary>
        ''' Returns the next value of the sequence named by Purpose. When GetCurrentValue yields "",
        ''' the sequence is first initialised with fixed settings and its first value is taken with
        ''' the given prefix and suffix. Otherwise the next value is taken for strlocation, without
        ''' prefix or suffix.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim seq As String
                Dim curval As String
                With objseq
                    curval = .GetCurrentValue(strUnqID, Purpose, "")
                    If curval = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        seq = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        ' The number is the Value column of the first row of the generator's XML
                        ' reply.
                        Return objTDll.FnXMLToDS(seq, "").Tables(0).Rows(0)("Value")
                    Else
                        seq = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(seq, "").Tables(0).Rows(0)("Value")
                    End If

                End With


            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Create a group for related control(s).
        ''' </summary>
        ''' <param name="dsTask">TBLOMTASK dataset</param>
        ''' <param name="CtlID">Control id belonging to group</param>
        ''' <param name="yRnEnable">Y if Set to enable, N if set to disable, Empty if should not be set</param>
        ''' <param name="yRnVisible">Y if Set to show, N if set to hide, Empty if should not be set</param>
        ''' <param name="yRnReadOnly">Y if Set to read only, N if set to read & write, Empty if should not be set</param>
        ''' <param name="yRnRowHide">Y if Set to RowHide, N if set to ClearRow, Empty if should not be set</param>
        ''' <param name="yRnClearCtl">Y if Set to ClearCtl, N if set to Ignore, Empty if should not be set</param>
        ''' <param name="FocusToCtlID">Control ID to set focus to, if need to focus on the control</param>
        ''' <param name="IsNewDataRow">If True, create a new row of dataset</param>
        ''' <remarks></remarks>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim i As Integer
                ' i starts at the last row index. With IsNewDataRow True it moves one past the end
                ' and a row is appended there, so each call writes a new row. With False the last
                ' row is overwritten, and on an empty table Rows(-1) throws.
                i = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                If IsNewDataRow = True Then
                    i = i + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= i Then
                        Dim dr As DataRow = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(dr)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(i).Item("CTLID") = CtlID
                ' An omitted Char parameter defaults to Nothing, which is Chr(0), and the column
                ' then gets "". A String such as "y" passed in converts to its first character.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("CLEARCTL") = ""
                End If
                ' In String comparisons Nothing equals "", so an empty FocusToCtlID also writes
                ' "".
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(i).Item("FOCUSTOCTRL") = ""
                End If
            Catch
                Throw
            End Try
        End Function


        ''' <summary>
        '''  Create('set') a new Account number
        ''' </summary>
        ''' <returns>Account number</returns>
        ''' <remarks></remarks>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            ' Takes the next value for the purpose and branch, then records it with SetNextValue.
            ' When that reply's Changed is not "0", the reply's Value is used instead. With no
            ' table or row, the function ends without Return and the caller receives Nothing.
            Try
                Dim strAutoNum As DataSet, strAutoNumRtn As DataSet, strSeqNm As String
                strAutoNum = New DataSet
                strAutoNumRtn = New DataSet
                With objseq
                    strAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If strAutoNum.Tables.Count > 0 Then
                        If strAutoNum.Tables(0).Rows.Count > 0 Then
                            strSeqNm = strAutoNum.Tables(0).Rows(0)("Value")
                            strAutoNumRtn = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strSeqNm, strPurpose, "", strBrID), "")
                            ' The reply must contain a first row with a Changed column.
                            If strAutoNumRtn.Tables(0).Rows(0)("Changed") <> "0" Then
                                strSeqNm = strAutoNumRtn.Tables(0).Rows(0)("Value")
                            End If
                            Return strSeqNm
                        End If
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function
        ''' <summary>
        ''' Reads the next value without recording it; FnFetchFrmDB uses this to preview the number
        ''' on a new screen. Unlike FnSetAutoNum, it does not check that a table exists before
        ''' reading Tables(0).
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim strAutoNum As DataSet, strAutoNumRtn As DataSet, strSeqNm As String
                strAutoNum = New DataSet
                strAutoNumRtn = New DataSet
                With objseq
                    strAutoNum = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If strAutoNum.Tables(0).Rows.Count > 0 Then
                        strSeqNm = strAutoNum.Tables(0).Rows(0)("Value")
                        Return strSeqNm
                    End If
                End With
            Catch
                Throw
            Finally
            End Try
        End Function

        ''' <summary>
        ''' Stamps one address fragment according to the operation tag and returns it as attribute
        ''' XML. "NC" and "GC" set approval fields based on FnChkApprv, plus PURPOSE, ID and SUBID.
        ''' "MC" sets modification fields. "A" sets approval fields and the keys. Every tag gets
        ''' CRTDBY and CRTDDT.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Dim index As Integer
            Try
                Dim dsAdds As New DataSet
                Dim StrRetOne() As String, StrDSAddrs As String
                Dim dtAddress As New DataTable
                StrRetOne = New String(2) {}
                dsAdds = objTDll.FnXMLToDS(strAddsXml, "")
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    ' FnChkApprv runs once per fragment, because callers call this method for each
                    ' address row.
                    StrRetOne = objuna.FnChkApprv(strUnqID, StrMnuId)

                    If StrRetOne(0) = "0" Then
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")

                    Else
                        ' These empty values only ensure the columns exist, since FnAssignToDS
                        ' skips writing "". A REJECT value or approval date already present keeps
                        ' its value.
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "Y", "ITEMDET")

                    End If
                    FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")

                ElseIf Oprtn = "MC" Then
                    FnAssignToDS(dsAdds, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsAdds, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    StrRetOne = objuna.FnChkApprv(strUnqID, StrMnuId)

                    If StrRetOne(0) = "0" Then
                        FnAssignToDS(dsAdds, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdds, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' When approval is not automatic, the approver and approval date are left
                        ' as they are while APPROVE becomes "Y".
                        FnAssignToDS(dsAdds, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdds, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdds, "SENDTOEDIT", "N", "ITEMDET")

                    End If
                    FnAssignToDS(dsAdds, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdds, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdds, "SUBID", SubID, "ITEMDET")

                End If
                ' CRTDBY and CRTDDT are set for every tag, including "MC".
                FnAssignToDS(dsAdds, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdds, "CRTDDT", AccessdDt, "ITEMDET")
                StrDSAddrs = objTDll.FnXMLInAttrFrmt(dsAdds)
                Return StrDSAddrs
            Catch
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sets a column to one value on every row of a table, adding the column as String when
        ''' missing. TblNumber goes through the String indexer, so it is a table name, and every
        ''' caller in this class passes one. An empty ItmVal writes nothing: new columns stay DBNull
        ''' and existing values are kept.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Dim i As Integer
            Try
                If Not DSet.Tables(TblNumber).Columns.Contains(ItmName) Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, System.Type.GetType("System.String"))
                    For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then
                            DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString()
                        End If
                    Next
                Else
                    If ItmVal <> "" Then
                        For i = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                            DSet.Tables(TblNumber).Rows(i).Item(ItmName) = ItmVal.ToString()
                        Next
                    End If
                End If
            Catch
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Adds the column unconditionally and fills only row 0. The column must not exist yet, or
        ''' Columns.Add throws, and the table must already have a row.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString()
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Same effect as FnAssignToDS, except that it finds the column by scanning for an exact
        ''' name match before adding it.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim strExistColm As Boolean = False
            Try
                Dim index As Integer
                For index = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(index).ColumnName = strItmName Then
                        strExistColm = True
                        Exit For
                    End If
                Next
                If strExistColm = False Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, System.Type.GetType("System.String"))
                End If
                For index = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    ' Empty values are skipped, as in FnAssignToDS, so existing cells keep their
                    ' contents.
                    If strItmVal <> "" Then
                        DSet.Tables(StrTblNum).Rows(index).Item(strItmName) = strItmVal.ToString()
                    End If
                Next
            Catch
                Throw
            Finally

            End Try
        End Function

    End Class
End Namespace
