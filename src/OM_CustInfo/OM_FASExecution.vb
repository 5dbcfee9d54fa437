' Serves a customer-master screen and its posting and pay-fetch actions. Screen entry points let
' FnAssgnEvToStr parse the XML into ColnEntVar and the class fields, parse it again into a
' DataSet, open a connection keyed by strUnqID, call the data-access objects and close the
' connection in Finally. FnSetToDB and FnDeleteFrmDB run their writes in a transaction and commit
' only while StrCommitFld stays "-1". Messages gather in strerrmsg and return inside the
' FuncSetXMLString XML, usually as element 1 beside a status in element 0. Fntask, FntaskMember
' and FnTaskGroup fill TBLOMTASK with per-control display flags.
Imports WELNONOFRW
Imports TTDataAccess.FRW
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.CBS_Config
Imports WELNONO.DAL_CustInfo
Imports WELNONO.BL_CustInfo
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTUnAuthorized

Namespace OM_CustInfo

    Public Class OM_FASExecution
        ''' <summary>
        ''' These helper objects are created once per instance and shared by every method; objtxn is
        ''' handed strUnqID on each call to name the connection and transaction it should act on.
        ''' </summary>
        Private objBbkConfig As New CBS_Config
        Private objBL As New clsBL_CustomerMaster
        Private objdraft As New DAL_Draft
        Private objdal As New clsDAL_FASExecution
        Private ObjWELNONO As New clsWELNONO
        Private objTDll As New StrManip
        Private objWELNONOGEN As New clsWELNONOGEN
        Private objXMLMsg As New clsXMLMessage
        Private objtxn As New DAComCon
        Private objseq As New DAComCon_SeqCreator
        Private objuna As New TTUnAuthorized
        Private objadd As New DAL_Address
        ''' <summary>
        ''' Filled by FuncGetXMLString inside FnAssgnEvToStr, read through FnRtnEntColValue and
        ''' passed to every FuncSetXMLString call, so it carries the screen's ev* values from
        ''' parsing through to the returned XML.
        ''' </summary>
        Private ColnEntVar() As Collection
        Private _ParentMnuId As String
        Private _ScrXmlSchema As String
        Private _ParentXML As String
        Private strScrChangXML As String
        Private _ScrXmlCaption As String
        Private _ParentScrId As String
        ''' <summary>
        ''' These strings are set by FnAssgnEvToStr and by the methods themselves; being fields,
        ''' they keep their last value until overwritten, so a method that skips a setter sees what
        ''' an earlier call on this instance left.
        ''' </summary>
        Private strCrtdBy, StrMnuId, strerrmsg1, SelectedItems As String
        Private StrChrgId, strapprove As String
        Private strPKID, StrBrId, strchecksum, StrCommitFld As String
        Private stradd, strCrtdDtTime As String
        Private strerrmsg, strlang As String
        ''' <summary>
        ''' strOPRTN holds evOprtnTag and selects the branch in FnSetToDB, FnFetchFrmDB and
        ''' FnAssignAddsToDS; strUnqID is user id, menu id and date-time joined, and names the
        ''' connection and transaction in every objtxn call.
        ''' </summary>
        Private strTblName, strOPRTN, strUnqID, strScrMnVal As String
        Private strMsgID, StrFldNm, StrtblNm As String, mode As String
        Private strconn As String
        Private strPrdId, StrDispFld As String
        Private strCusId, StrMsgParam As String
        Private strscreenxml As String, StrOprBrId As String, strtxnflag As String, strScrID As String
        Private tranmode1 As Boolean, tranmode2 As Boolean
        ''' <summary>
        ''' Each name in these lists gets its own New DataSet. ds is filled by FnAssgnEvToStr and
        ''' dsRtn by a second parse of the same XML, so they are separate objects and a change to
        ''' one is not seen in the other.
        ''' </summary>
        Private dsRtn, dsBy, ds, DsSel, dss, dsdraft, dsChrgTmp, dsnew, DsObj As New DataSet
        Private dsAddRef, dsAdd, dsDesc As New DataSet
        Private dssnew, dssupd, dsreturn As New DataSet
        Private DRW, dradd As DataRow
        ''' <summary>
        ''' Arrays declared with (2) have three elements, 0 to 2; element 0 carries a status code
        ''' and element 1 XML or message text. StrRet is a field, so a path that sets only element 1
        ''' returns element 0 as an earlier call left it.
        ''' </summary>
        Private StrRet(2), StrUnRet(2), StrAddRet(2), StrRetLcl(2) As String
        Private strChargeID(2), Ret(2), RetDesc(2), strLclRet(2), strAppRet(2) As String
        Private StrSelChkLstItems() As String
        ''' <summary>
        ''' inti indexes the charge-id rows in FnCallFrmUIEvent; IntVald indexes the validation rows
        ''' in FnDeleteFrmDB.
        ''' </summary>
        Private inti As Integer
        Private IntVald As Integer
        ''' <summary>
        ''' This function is to call when the screen is loading
        ''' </summary>
        ''' <param name="strXml">Accepts strXml that contains both HTML Control Values and Screen Parameters</param>
        ''' <param name="AllowOverride">Indicates whether the screen level Xml Schema may be overridden.</param>
        ''' <returns>It returns a string array: element 0 is the success flag "-1", element 1 is the screen XML with the business date filled in.</returns>
        ''' <remarks>This function initiates the values of the screen controls</remarks>
        Public Function FnInitPage(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsInit As New DataSet
                ' This local StrRet hides the field of the same name, so this method always
                ' returns a fresh array.
                Dim StrRet(2) As String

                dsInit.DataSetName = "DETAIL"
                ' Runs first so that strUnqID and strconn are set before the connection below is
                ' opened; dsInit is named DETAIL before it is filled.
                FnAssgnEvToStr(strXml, ColnEntVar, dsInit)
                ' The same XML is parsed again into the dsRtn field, checked against the screen
                ' schema; this copy is the one edited and returned.
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, Me._ScrXmlSchema)
                ' Puts the evBusnsDt value into the AsonDate control so the screen opens showing
                ' the business date; TBLCONTROL must exist and have a row or this throws.
                dsRtn.Tables("TBLCONTROL").Rows(0).Item("AsonDate") = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' The connection is opened and closed straight away with nothing run between, and
                ' tranmode1 keeps the open result without it being checked.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn) 'create connection
                objtxn.FuncCloseConnection(strUnqID) 'close connection
                ' Element 0 is always "-1" here; a failure surfaces only as the exception rethrown
                ' below.
                StrRet(0) = "-1"
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' These three properties only store and return their backing fields; nothing else in this
        ''' class reads them.
        ''' </summary>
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
        ''' This function extracts values from strXML and assigns the required values to the class level variables.
        ''' </summary>
        ''' <param name="strXML">Accepts strXml value 
        ''' strXml (String Type) that contains both Value of HTML Controls and Screen Parameters </param>
        ''' <param name="Coln"> Accepts Coln value which declared in calling function
        ''' Coln ( Collection Type ) - represents names collection which contains column (HTML Control IDs or Attributes) names. </param>
        ''' <param name="dsXml"> Accepts the DataSet which is filled with the cell values (HTML Control values).</param>
        ''' <remarks>It assigns values from strXML which comes from UI to variables like strUnqID, strlang etc.</remarks>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef dsXml As DataSet)
            Try
                ' Parses into the ColnEntVar field and dsXml; the Coln parameter itself is not
                ' read, so callers see the parsed names through the field. With no return type and
                ' no Return the function yields Nothing, and every caller ignores it.
                objXMLMsg.FuncGetXMLString(strXML, ColnEntVar, dsXml, strerrmsg, _ScrXmlSchema)
                ' strconn comes from CBS_Config on every call, never from the screen XML.
                strconn = objBbkConfig.GetCnStr
                ' Each ev* name is looked up in ColnEntVar; the fields set here feed connection
                ' naming, message language, branch values and the creator and time stamps used by
                ' the other methods.
                StrMnuId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evMnuId")
                strCrtdBy = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
                strCrtdDtTime = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evDateTime")
                strlang = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrBrwLang")
                strOPRTN = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evOprtnTag")
                StrOprBrId = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBrId")
                strScrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evScrId")
                ' Example: user "U1", menu "M5" and date-time "10:30 AM" give "U1M510:30 AM",
                ' which the next line turns into "U1M510:30AM". Two requests with the same user,
                ' menu and date-time get the same key.
                strUnqID = strCrtdBy & StrMnuId & strCrtdDtTime
                ' Only spaces are removed; every other character of the three parts stays in the
                ' key.
                strUnqID = Replace(strUnqID, " ", "")

            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Parses no XML, so strUnqID and strconn are whatever an earlier call on this instance
        ''' set. The connection opens before Try, so a failed open is not followed by the close in
        ''' Finally.
        ''' </summary>
        Public Function FnCheckValidation(ByVal StrbrID As String, ByVal StrMnth As String, ByVal StrYr As String, ByVal StrPosttype As String, ByVal StrDate As String) As String()
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Try
                ' The DAL result array is returned unchanged; note the DAL receives month and year
                ' ahead of the branch, not in this method's parameter order.
                strLclRet = objdal.FnChkAcctID(strUnqID, StrMnth, StrYr, StrbrID, StrPosttype, StrDate)
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
            Return strLclRet
        End Function

        ''' <summary>
        ''' Reads branch, year, month, post type and as-on date from TBLCONTROL plus the user id,
        ''' then runs the bill posting on a connection closed by Finally; no transaction is begun
        ''' here.
        ''' </summary>
        Public Function FnPayPosting(ByVal strXml As String, ByVal AllowOverride As String) As String()
            ' Must run before the parse below so that strUnqID and strconn exist for the
            ' connection.
            FnAssgnEvToStr(strXml, ColnEntVar, ds)
            objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
            ' Row 0 of TBLCONTROL and TBLCONTROLDEF must exist with these columns; the Object
            ' values are converted to String implicitly.
            Dim BrCode As String = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchID")
            strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
            Dim StrBusDate, StrMonth, StrYear, StrPostType, strUsrID As String
            StrYear = dsRtn.Tables("TBLCONTROL").Rows(0)("Year")
            StrMonth = dsRtn.Tables("TBLCONTROL").Rows(0)("month")
            StrPostType = dsRtn.Tables("TBLCONTROL").Rows(0)("PostType")
            StrBusDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AsonDate")
            ' The same ev value that FnAssgnEvToStr already stored in strCrtdBy.
            strUsrID = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evUsrId")
            ' Opened before Try, so a failed open skips the close in Finally; all later work runs
            ' inside Try.
            tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
            Try
            strLclRet = objdal.FnPayBillPost(strUnqID, BrCode, StrMonth, StrYear, StrPostType, StrBusDate, strUsrID)
            ' A "-1" result adds message V328 and any other result V329; both paths leave element
            ' 0 as "-1", so the caller tells the outcomes apart only by the message.
            If strLclRet(0) = "-1" Then
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V328", "PROCESS", objTDll.FNReadResource("V328", strlang, "MSG"), "")
                strLclRet(1) = strerrmsg
                strLclRet(0) = "-1"
            Else
                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V329", "PROCESS", objTDll.FNReadResource("V329", strlang, "MSG"), "")
                strLclRet(1) = strerrmsg
                strLclRet(0) = "-1"
            End If
            ' Replaces the message string just stored in element 1 with the full screen XML, which
            ' carries strerrmsg.
            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
            Return strLclRet
        End Function
        ''' <summary>
        ''' Saves the screen according to strOPRTN: NC/GC insert the master, E runs the posting, MC
        ''' only rebuilds the XML, NF/GF insert or update a draft, A applies a pending approval and
        ''' R rejects one. A tag outside these falls through to the common return with no database
        ''' work.
        ''' </summary>
        Public Function FnSetToDB(ByVal strXml As String, ByVal AllowOverride As String) As String()
            Try
                Dim ds_Det_GrdXML As New DataSet
                Dim dt As New DataSet
                Dim dsAddCopy As New DataSet
                Dim dsCus As New DataSet
                Dim strPadZero As String
                Dim incr, incri, incrj, incrk As Integer
                ' The "0" placed between the customer type letter and the auto number when the
                ' approval branch rebuilds the customer id.
                strPadZero = "0"
                ' Starts at "-1" (commit); any failing step sets "0", and each branch commits or
                ' rolls back on the final value.
                StrCommitFld = "-1"
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                StrBrId = dsRtn.Tables("TBLCONTROL").Rows(0)("BranchID")
                ' HDU_PK_ID identifies the draft row for GF; TBLCONTROL and TBLCONTROLDEF must
                ' each have a row or these lines throw before any connection is opened.
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                ' The first table's name is later handed to FnReadCaption in the approval branch
                ' to look up the CusID caption.
                strTblName = dsRtn.Tables(0).TableName
                Dim StrBusDate, StrMonth, StrYear As String
                StrYear = dsRtn.Tables("TBLCONTROL").Rows(0)("Year")
                StrMonth = dsRtn.Tables("TBLCONTROL").Rows(0)("month")
                StrBusDate = dsRtn.Tables("TBLCONTROL").Rows(0)("AsonDate")
                ' Opened inside Try, so the Finally below closes it on every path, the early
                ' returns included.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                ' The whole dsRtn goes to the insert as one XML string; a "-1" result commits with
                ' P020 and any other result rolls back with P006.
                If strOPRTN = "NC" Or strOPRTN = "GC" Then
                    '******NEW SAVE - Used to save into the master table.
                    Dim strtemp As String
                    strtemp = objTDll.FnDSToXML(dsRtn)
                    ' Now save the information into the database.
                    strLclRet = objdal.FuncCus_sInsCusMst(strUnqID, strtemp)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P020", "Process", objTDll.FNReadResource("P020", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P006", "Process", objTDll.FNReadResource("P006", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    ' Returns from inside Try; Finally still closes the connection, and since
                    ' strtxnflag is not set in this branch, Finally acts on the value it already
                    ' holds.
                    Return StrRet
                ElseIf strOPRTN = "E" Then
                    ' filetyp and PostType below are fixed at "1", and CInt throws when Year is
                    ' not numeric.
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    Dim filetyp As String = "1"
                    Dim PostType As String = "1"


                    ' Arguments go month, year as Integer, branch, the two fixed flags, business
                    ' date, user, and last the connection key.
                    strLclRet = objdal.FnExecFASPosting(StrMonth, CInt(StrYear), StrBrId, filetyp, PostType, StrBusDate, strCrtdBy, strUnqID)
                    If strLclRet(0) = "-1" Then
                        StrRet(0) = "-1"
                        ' The English text serves as both message code and resource key; "-1"
                        ' commits, anything else rolls back with the "FAS Already Posted" text.
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "FAS Posted Successfully", "Process", objTDll.FNReadResource("FAS Posted Successfully", strlang, "MSG"), "")
                        objtxn.FuncCommitTransaction(strUnqID)
                    Else
                        StrRet(0) = "0"
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "FAS Already Posted", "Process", objTDll.FNReadResource("FAS Already Posted", strlang, "MSG"), "")
                        objtxn.FuncRollbackTransaction(strUnqID)
                    End If
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "MC" Then
                    ' Element 0 is not set on this path, so StrRet(0) holds what an earlier call
                    ' left.
                    Dim strtemp As String

                    strtemp = objTDll.FnDSToXML(dsRtn)
                    StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                    Return StrRet
                ElseIf strOPRTN = "NF" Then
                    ' Draft key "BrId|CusID": branch "001" and customer "C42" give "001|C42"; the
                    ' approval and rejection branches build the same key.
                    strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("CusID")
                    ' MemLName is stored as the draft's display text.
                    StrDispFld = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("MemLName")
                    ' strtxnflag "Y" marks an open transaction so that Finally rolls it back if an
                    ' exception leaves the branch before commit or rollback.
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    strtxnflag = "Y"
                    strscreenxml = objTDll.FnDSToXML(dsRtn)
                    ' The full dsRtn XML is saved as the draft body along with creator and time
                    ' stamps.
                    strLclRet = objdraft.FnInsertDraft(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, StrDispFld, strscreenxml, strCrtdBy, strCrtdDtTime)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If
                    ' The message follows StrCommitFld rather than the draft result directly; both
                    ' agree because nothing else changes StrCommitFld on this path.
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
                    ' Updates the draft row named by strPKID. StrDispFld is not set on this path,
                    ' so it carries an earlier call's value, and the body comes from ds (filled by
                    ' FnAssgnEvToStr) rather than dsRtn.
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
                    ' Approval works on the pending change stored under the "BrId|CusID" key.
                    strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("CusID")
                    strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    strtxnflag = "Y"
                    ' FnApprove's element 0 picks the path: "1" applies the pending record, "2"
                    ' commits with P014, "3" and "5" roll back with P007 or P008, and "4" runs the
                    ' child-approval check; for "1", element 1 holds the pending data.
                    strAppRet = objuna.FnApprove(strUnqID, StrMnuId, strScrMnVal, StrOprBrId, strCrtdBy, strCrtdDtTime)
                    If strAppRet(0) = "1" Then
                        Dim Dsuprec As New DataSet
                        ' Element 1 parses to a one-row table whose column 0 holds the pending
                        ' screen XML and whose other columns are approval fields; Dsuprec is that
                        ' screen XML parsed, and dsnew a copy of it.
                        dssupd = objTDll.FnXMLToDS(strAppRet(1), "")
                        Dsuprec = objTDll.FnXMLToDS(dssupd.Tables(0).Rows(0)(0), "")
                        dsnew = Dsuprec.Copy

                        ' Starts at 1 to skip the screen-XML column; each approval field is added
                        ' to CUS_tCusMst if missing and written on every row, with empty values
                        ' skipped.
                        For incr = 1 To dssupd.Tables(0).Columns.Count - 1
                            Call FnAssignToDSApp(dsnew, dssupd.Tables(0).Columns(incr).ToString, dssupd.Tables(0).Rows(0)(incr), "CUS_tCusMst")
                        Next


                        Dim gukeyvalue As Object
                        ' Detail_GrdXml holds a grid in attribute-form XML. When it has rows it is
                        ' turned into element form, re-parsed, renamed ITEMDET, stamped with the
                        ' same approval fields and written back in attribute form.
                        gukeyvalue = dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml")
                        If gukeyvalue <> "" Then
                            ds_Det_GrdXML = objTDll.FnXMLToDS(gukeyvalue, "")
                            If ds_Det_GrdXML.Tables.Count > 0 Then
                                If ds_Det_GrdXML.Tables(0).Rows.Count > 0 Then
                                    gukeyvalue = objTDll.FnXMLInEltFrmt(ds_Det_GrdXML)
                                    ds_Det_GrdXML = objTDll.FnXMLToDS(gukeyvalue, "")
                                    ds_Det_GrdXML.Tables(0).TableName = "ITEMDET"
                                    For incr = 1 To dssupd.Tables(0).Columns.Count - 1
                                        Call FnAssignToDSApp(ds_Det_GrdXML, dssupd.Tables(0).Columns(incr).ToString, dssupd.Tables(0).Rows(0)(incr), "ITEMDET")
                                    Next
                                    dsnew.Tables("CUS_tGeneral").Rows(0).Item("Detail_GrdXml") = objTDll.FnXMLInAttrFrmt(ds_Det_GrdXML)
                                End If
                            End If

                        End If
                        Dim desckeyvalue As Object
                        ' The Description grid goes through the same steps, but without the table
                        ' and row count checks, so grid XML that parses to no tables throws at
                        ' Tables(0).
                        desckeyvalue = dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml")
                        If desckeyvalue <> "" Then
                            dt = objTDll.FnXMLToDS(desckeyvalue, "")
                            desckeyvalue = objTDll.FnXMLInEltFrmt(dt)
                            dt = objTDll.FnXMLToDS(desckeyvalue, "")
                            dt.Tables(0).TableName = "ITEMDET"
                            For incr = 1 To dssupd.Tables(0).Columns.Count - 1
                                Call FnAssignToDSApp(dt, dssupd.Tables(0).Columns(incr).ToString, dssupd.Tables(0).Rows(0)(incr), "ITEMDET")
                            Next

                            dsnew.Tables("CUS_tMemTypes").Rows(0).Item("Description_GrdXml") = objTDll.FnXMLInAttrFrmt(dt)

                        End If


                        ' objdal needs the screen schema before the master update below.
                        objdal.ScrXmlSchema = _ScrXmlSchema


                        ' Flags handed to FuncCUS_sUPDCusMst: approval passes "N" and "Y",
                        ' rejection passes "R" and "N".
                        Dim strOldBrNm As String = "N"
                        Dim strNewBrNm As String = "Y"

                        Dim strCusId As String
                        ' This local strCusId hides the field of the same name; it keeps the id as
                        ' the screen sent it, compared below with the rebuilt id and used for the
                        ' address rows.
                        strCusId = dsRtn.Tables(0).Rows(0)("CusId")

                        Dim strAutoNum As String

                        strAutoNum = dsRtn.Tables("TBLCONTROL").Rows(0).Item("AutoNum")

                        Dim CusTyp As String
                        Dim strCusType As String
                        ' The constitution code is looked up to pick the customer type letter:
                        ' "Individual" gives I, "Institution" gives N, any other type T. The
                        ' lookup must return at least one row.
                        dsCus = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, dsRtn.Tables("CUS_tCusMst").Rows(0)("ConstCode")), "")
                        strCusType = dsCus.Tables(0).Rows(0)("ConstType")
                        If strCusType = "Individual" Then
                            CusTyp = "I"
                        ElseIf strCusType = "Institution" Then
                            CusTyp = "N"
                        Else
                            CusTyp = "T"
                        End If

                        ' Pads the branch id to three characters: "7" becomes "007", "12" becomes
                        ' "012", "123" stays, and an empty id becomes "00". The padded value stays
                        ' in the StrBrId field until FnChkChildApproval resets it.
                        If Len(StrBrId) <= 1 Then
                            StrBrId = "00" & StrBrId
                        ElseIf Len(StrBrId) >= 2 And Len(StrBrId) < 3 Then
                            StrBrId = "0" & StrBrId
                        End If

                        Dim strShareType As String
                        ' ShrType comes from dsnew, the approved copy. "ASREP" or "ASINST" in any
                        ' letter case give A, "BS" only in exactly that case gives B, anything
                        ' else N.
                        strShareType = dsnew.Tables("TBLCONTROL").Rows(0).Item("ShrType")

                        If UCase(strShareType) = "ASREP" Or UCase(strShareType) = "ASINST" Then
                            strShareType = "A"
                        ElseIf strShareType = "BS" Then
                            strShareType = "B"
                        Else
                            strShareType = "N"
                        End If

                        Dim strNewCusID As String
                        ' Example: share letter A, branch "007", type I, the "0" pad and AutoNum
                        ' "15" give "A007I015".
                        strNewCusID = strShareType & StrBrId & CusTyp & strPadZero & strAutoNum

                        ' When the rebuilt id differs from the screen's CusID after trimming,
                        ' NewCusID is set and message P010 is added with the CusID caption filled
                        ' in twice and the new id appended.
                        If strCusId.Trim <> strNewCusID.Trim Then
                            dsnew.Tables("TBLCONTROL").Rows(0).Item("NewCusID") = strNewCusID.Trim
                            StrMsgParam = clsXMLMessage.FnReadCaption(ScrXmlCaption, strTblName, "CusID")
                            StrMsgParam = clsXMLMessage.FnAssgnMsgParam(StrMsgParam & "|" & StrMsgParam, objTDll.FNReadResource("P010", strlang, "MSG"))
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P010", "PROCESS", StrMsgParam & " " & strNewCusID, "")
                        End If
                        ' Row 0's ChargeID decides whether approval date and user are stamped onto
                        ' every CUS_tAcctCharges row.
                        SelectedItems = dsnew.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeID")
                        If SelectedItems <> "" Then
                            Call FnAssignToDSApp(dsnew, "LSTAPPRVDDT", strCrtdDtTime, "CUS_tAcctCharges")
                            Call FnAssignToDSApp(dsnew, "LSTAPPRVDBY", strCrtdBy, "CUS_tAcctCharges")
                        End If
                        ' The master update receives dsnew as XML from FuncSetXMLString, which
                        ' also carries the messages gathered so far.
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsnew, strerrmsg), AllowOverride, strOldBrNm, strNewBrNm, strOPRTN, _ScrXmlCaption)


                        ' Works through the ByRef strLclRet: failed child checks set element 0 to
                        ' "0" and element 1 to the message string. It reads ds, not dsnew, and
                        ' resets the StrBrId and strPrdId fields from ds.
                        FnChkChildApproval(strUnqID, ds, strLclRet)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        ' A failure returns at once with the screen XML in element 1; the rollback
                        ' and cleared strtxnflag keep Finally from rolling back again, and StrRet
                        ' is not used on this path.
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            Return strLclRet
                        End If

                        ' The pending unauthorized record is deleted only after a successful
                        ' update; a failed delete skips the address step and leads to a rollback.
                        If strLclRet(0) = "-1" Then
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                        End If
                        If strLclRet(0) = "-1" Then
                            Dim strAddXml As String
                            Dim strtemp2 As String
                            dsAddCopy = dsnew.Copy
                            ' Column 0 of TBLCONTROL in the approved copy holds the address XML;
                            ' an empty value skips the address update.
                            strAddXml = dsAddCopy.Tables("TBLCONTROL").Rows(0)(0)

                            If strAddXml <> "" Then
                                dsAddRef = objTDll.FnXMLToDS(strAddXml, "")
                                strAddXml = objTDll.FnXMLInEltFrmt(dsAddRef)
                                dsAddRef = objTDll.FnXMLToDS(strAddXml, "")
                                ' dsAdd is a one-row ITEMDET table reused for every address row:
                                ' columns are added on the first pass, and each later pass
                                ' overwrites that same row.
                                dsAdd = New DataSet
                                dsAdd.Tables.Add("ITEMDET")
                                dradd = dsAdd.Tables("ITEMDET").NewRow
                                dsAdd.Tables("ITEMDET").Rows.Add(dradd)

                                stradd = ""
                                For incri = 0 To dsAddRef.Tables(0).Rows.Count - 1
                                    For incrj = 0 To dsAddRef.Tables(0).Columns.Count - 1
                                        If incri = 0 Then
                                            dsAdd.Tables("ITEMDET").Columns.Add(dsAddRef.Tables(0).Columns(incrj).ColumnName)
                                        End If
                                        dsAdd.Tables("ITEMDET").Rows(0)(incrj) = dsAddRef.Tables(0).Rows(incri).Item(incrj)
                                    Next
                                    ' Approval fields are added only on the first pass; since the
                                    ' inner loop rewrites only the address columns, those fields
                                    ' keep their values on later passes.
                                    If incri = 0 Then
                                        For incrk = 1 To dssupd.Tables(0).Columns.Count - 1
                                            Call FnAssignToDS(dsAdd, dssupd.Tables(0).Columns(incrk).ToString, dssupd.Tables(0).Rows(0)(incrk), "ITEMDET")
                                        Next
                                    End If
                                    strAddXml = objTDll.FnXMLInAttrFrmt(dsAdd)
                                    ' Each address is stamped by FnAssignAddsToDS with purpose
                                    ' "CUS", the screen's customer id, sub-id "1" and the current
                                    ' operation, then appended as XML.
                                    strtemp2 = FnAssignAddsToDS("CUS", strCusId, "1", strAddXml, strCrtdDtTime, strCrtdBy, strOPRTN)
                                    stradd &= strtemp2
                                Next
                                ' Every <NewDataSet> tag in the joined pieces is removed and one
                                ' pair wraps the whole, so "<NewDataSet>X</NewDataSet>" followed
                                ' by "<NewDataSet>Y</NewDataSet>" becomes
                                ' "<NewDataSet>XY</NewDataSet>".
                                stradd = Replace(stradd, "<NewDataSet>", "")
                                stradd = Replace(stradd, "</NewDataSet>", "")
                                stradd = "<NewDataSet>" & stradd & "</NewDataSet>"
                                ' All addresses go to the address table in one call; a failure
                                ' only sets StrCommitFld to "0", and the rollback follows below.
                                StrAddRet = objadd.FuncSetToDB(strUnqID, stradd, "Y", "A")
                                If StrAddRet(0) <> "-1" Then
                                    StrCommitFld = "0"
                                End If
                            End If
                        End If

                        ' P003 when every step passed, E001 otherwise; the message is appended
                        ' after the If chain.
                        If StrCommitFld = "-1" Then
                            strMsgID = "P003"
                        Else
                            strMsgID = "E001"
                        End If
                    ElseIf strAppRet(0) = "2" Then
                        ' Code "2" leaves StrCommitFld at "-1", so this path commits.
                        strMsgID = "P014"
                    ElseIf strAppRet(0) = "3" Then
                        strMsgID = "P007"
                        StrCommitFld = "0"
                    ElseIf strAppRet(0) = "4" Then
                        ' The child check runs on dsRtn, then FnChkChildApproval adds its own
                        ' findings to strLclRet.
                        strLclRet = objdal.FnCheckChildApprvl(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, _ScrXmlCaption)
                        FnChkChildApproval(strUnqID, ds, strLclRet)
                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If
                        ' On failure the rollback happens here and strtxnflag is cleared, so
                        ' neither commit nor rollback below runs again; strMsgID is not set on
                        ' this path and keeps an earlier value.
                        If StrCommitFld = "0" Then
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                            objtxn.FuncRollbackTransaction(strUnqID)
                            strtxnflag = "N"
                            StrRet(0) = "0"
                            StrCommitFld = "0"
                        End If
                        If strLclRet(0) = "-1" Then
                            ' Passing checks delete the pending record and report V040; a failed
                            ' delete still reports V040 but turns the commit into a rollback.
                            strLclRet = objuna.FnDeleteUnAuth(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If
                            strMsgID = "V040"
                        End If
                    ElseIf strAppRet(0) = "5" Then
                        ' Code "5" forces a rollback like code "3".
                        strMsgID = "P008"
                        StrCommitFld = "0"
                    End If
                    ' strMsgID is a field; an empty value adds no message.
                    If strMsgID = "" Then
                        strerrmsg = strerrmsg
                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, strMsgID, "Process", objTDll.FNReadResource(strMsgID, strlang, "MSG"), "")
                    End If
                    ' Commits when nothing failed; otherwise rolls back only while a transaction
                    ' is still marked open, setting element 0 to "0".
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "-1"
                    ElseIf strtxnflag = "Y" Then
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                        StrRet(0) = "0"
                    End If
                ElseIf strOPRTN = "R" Then
                    ' FnReject must return "-1" before the master is updated with flags "R" and
                    ' "N" and an empty caption; any other reject code is passed back as element 0
                    ' with E001.
                    strScrMnVal = dsRtn.Tables(0).Rows(0).Item("BrId") + "|" + dsRtn.Tables(0).Rows(0).Item("CusID")
                    tranmode2 = objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
                    strtxnflag = "Y"
                    Dim RejRet() As String
                    RejRet = objuna.FnReject(strUnqID, StrMnuId, strScrMnVal, StrOprBrId)
                    If RejRet(0) = "-1" Then
                        Dim strOldBrNm, strNewBrNm As String
                        strOldBrNm = "R"
                        strNewBrNm = "N"
                        strLclRet = objdal.FuncCUS_sUPDCusMst(strUnqID, objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg), AllowOverride, strOldBrNm, strNewBrNm, strOPRTN, "")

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
                        StrRet(0) = RejRet(0)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "ERROR", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                    End If
                    ' Both outcomes clear strtxnflag, so Finally only closes the connection.
                    If StrCommitFld = "-1" Then
                        objtxn.FuncCommitTransaction(strUnqID)
                        strtxnflag = "N"
                    Else
                        objtxn.FuncRollbackTransaction(strUnqID)
                        strtxnflag = "N"
                    End If
                End If
                ' NF, GF, A and R end here; element 1 is the dsRtn screen XML carrying every
                ' message added above.
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet
            Catch ex As Exception
                Throw
            Finally
                ' strtxnflag is "Y" only while a transaction begun in a branch is still open, as
                ' when an exception is thrown in between; it is rolled back before the connection
                ' closes.
                If strtxnflag = "Y" Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Checks child records of the share account against the business date and merges failures
        ''' into the ByRef strLclRet; results reach the caller only through that array.
        ''' </summary>
        Public Function FnChkChildApproval(ByVal strUnqID As String, ByVal ds As DataSet, ByRef strLclRet() As String) As String()
            Try
                Dim strLocalStr() As String
                ReDim strLocalStr(2)
                Dim strMsg, strAcc, strAcctID As String
                ' strAcc holds the business date from the ev values.
                strAcc = objWELNONOGEN.FnRtnEntColValue(ColnEntVar, "evBusnsDt")
                ' Overwrites the StrBrId and strPrdId fields; CUS_tCusMst and CUS_tShrAcctMst in
                ' ds must each have a row.
                StrBrId = ds.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strAcctID = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("AcctID")
                strLocalStr = objdal.FnCusChkBOChildApproval(strUnqID, StrBrId, strPrdId, strAcctID, strAcc)
                ' When the caller's result already failed, its message becomes the base so child
                ' messages are appended after it.
                If strLclRet(0) = "0" Then
                    strerrmsg = strLclRet(1)
                End If
                Dim dtCheck As New DataSet
                Dim intIncr, intLst As Integer
                ' "0" means failures: element 1 is XML with one row each, giving ERRORNO and
                ' VALUE. Each code is read as a resource, its parameter filled with VALUE and
                ' appended as an ERROR; strLclRet ends with "0" and the joined message string, not
                ' screen XML.
                If strLocalStr(0) = "0" Then
                    dtCheck = objTDll.FnXMLToDS(strLocalStr(1), "")
                    intLst = dtCheck.Tables(0).Rows.Count - 1
                    For intIncr = 0 To intLst
                        strLclRet(0) = strLocalStr(0)
                        strerrmsg1 = objTDll.FNReadResource(dtCheck.Tables(0).Rows(intIncr).Item("ERRORNO"), strlang, "MSG")
                        strMsg = clsXMLMessage.FnAssgnMsgParam(dtCheck.Tables(0).Rows(intIncr).Item("VALUE"), strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dtCheck.Tables(0).Rows(intIncr).Item("ERRORNO"), "ERROR", strMsg, "")
                        strLclRet(1) = strerrmsg
                    Next intIncr
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Loads an employee's pay details for a year and month when the operation is V; any other
        ''' operation only marks evTaskName and returns the dsRtn XML.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)

                ' EmpNo serves as both the customer id field and the screen key.
                strCusId = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                strPKID = dsRtn.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = dsRtn.Tables("TBLCONTROL").Rows(0).Item("EmpNo")
                Dim strYear, strMonth As String
                strYear = dsRtn.Tables("TBLCONTROL").Rows(0).Item("Year")
                strMonth = dsRtn.Tables("TBLCONTROL").Rows(0).Item("month")
                ' Opened inside Try so that Finally closes it, also after the returns below.
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)
                If strOPRTN = "V" Then
                    objBL.ScrXmlSchema = _ScrXmlSchema
                    objBL.ScrXmlCaption = _ScrXmlCaption
                    ' On "-1", element 1 parses to a table whose first row holds the pay columns
                    ' copied below.
                    strLclRet = objdal.FnFetchPayProc(strUnqID, strCusId, strYear, strMonth)
                    If strLclRet(0) = "-1" Then
                        Dim dsEmp, dsPym, dsArt As New DataSet
                        Dim drwVal As DataRow
                        dsArt = objTDll.FnXMLToDS(strLclRet(1), "")
                        ' Values go into ds, the copy serialized below, not dsRtn. Each column is
                        ' copied by name, so both the result and ds's TBLCONTROL must contain
                        ' every one of them.
                        drwVal = ds.Tables("TBLCONTROL").Rows(0)
                        drwVal.Item("TotEar") = dsArt.Tables(0).Rows(0).Item("TotEar")
                        drwVal.Item("Basic") = dsArt.Tables(0).Rows(0).Item("Basic")
                        drwVal.Item("SpPay") = dsArt.Tables(0).Rows(0).Item("SpPay")
                        drwVal.Item("HRA") = dsArt.Tables(0).Rows(0).Item("HRA")
                        drwVal.Item("DA") = dsArt.Tables(0).Rows(0).Item("DA")
                        drwVal.Item("SplAllow") = dsArt.Tables(0).Rows(0).Item("SplAllow")
                        drwVal.Item("CCA") = dsArt.Tables(0).Rows(0).Item("CCA")
                        drwVal.Item("ConveyAllow") = dsArt.Tables(0).Rows(0).Item("ConveyAllow")
                        drwVal.Item("CashAllow") = dsArt.Tables(0).Rows(0).Item("CashAllow")
                        drwVal.Item("WashAllow") = dsArt.Tables(0).Rows(0).Item("WashAllow")
                        drwVal.Item("DeputAllow") = dsArt.Tables(0).Rows(0).Item("DeputAllow")
                        drwVal.Item("TotDedu") = dsArt.Tables(0).Rows(0).Item("TotDedu")
                        drwVal.Item("NetPay") = dsArt.Tables(0).Rows(0).Item("NetPay")
                        drwVal.Item("FestAdv") = dsArt.Tables(0).Rows(0).Item("FestAdv")
                        drwVal.Item("LIC") = dsArt.Tables(0).Rows(0).Item("LIC")
                        drwVal.Item("GrpIns") = dsArt.Tables(0).Rows(0).Item("GrpIns")
                        drwVal.Item("RecDep") = dsArt.Tables(0).Rows(0).Item("RecDep")
                        drwVal.Item("Pf") = dsArt.Tables(0).Rows(0).Item("Pf")
                        drwVal.Item("VolPF") = dsArt.Tables(0).Rows(0).Item("VolPF")
                        drwVal.Item("SSLPrin") = dsArt.Tables(0).Rows(0).Item("SSLPrin")
                        drwVal.Item("SSLInt") = dsArt.Tables(0).Rows(0).Item("SSLInt")
                        drwVal.Item("HBA1") = dsArt.Tables(0).Rows(0).Item("HBA1")
                        drwVal.Item("HBA2") = dsArt.Tables(0).Rows(0).Item("HBA2")
                        drwVal.Item("HBA3") = dsArt.Tables(0).Rows(0).Item("HBA3")
                        drwVal.Item("HBA4") = dsArt.Tables(0).Rows(0).Item("HBA4")
                        drwVal.Item("HBAInt") = dsArt.Tables(0).Rows(0).Item("HBAInt")
                        drwVal.Item("VechAdv") = dsArt.Tables(0).Rows(0).Item("VechAdv")
                        drwVal.Item("ScrInt") = dsArt.Tables(0).Rows(0).Item("ScrInt")
                        drwVal.Item("Quarters") = dsArt.Tables(0).Rows(0).Item("Quarters")
                        drwVal.Item("IncTax") = dsArt.Tables(0).Rows(0).Item("IncTax")
                        drwVal.Item("OtherRec") = dsArt.Tables(0).Rows(0).Item("OtherRec")
                    End If

                    ' "0" adds V017 and is returned as "1"; every other code, "-1" included, is
                    ' returned as "-1" with the ds XML.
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
                End If
                ' For operations other than V, evTaskName becomes ChkLstBoxLoad before the XML is
                ' built, and StrRet(0) stays as an earlier call set it.
                objWELNONOGEN.FnChngEntColValues(ColnEntVar, "evTaskName", "ChkLstBoxLoad")
                StrRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        ''' <summary>
        ''' Deletes a customer master in one transaction: when FnCusMstAppChk returns "-1" child
        ''' records are checked first, otherwise the unauthorized copies and the master are deleted
        ''' directly. The caller gets "-1" only when the transaction commits, "0" otherwise, with
        ''' the screen XML.
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXml As String, Optional ByVal AllowOverride As Boolean = False) As String()
            ' True only between begin and commit or rollback, so Finally rolls back only a
            ' transaction left open by an exception.
            Dim blnTranMode As Boolean = False
            Try
                ' These locals hide the fields of the same names.
                Dim strAppRet(2), strLclRet(2), strMsg, strMsgPrm As String
                strAppRet(0) = "-1"
                strLclRet(0) = "-1"

                Dim dsMsg As New DataSet
                Dim strResult As String = "-1"
                StrCommitFld = "-1"

                'function call to assign values present in XML to global variables

                FnAssgnEvToStr(strXml, ColnEntVar, ds)
                ' The first table's BrId and CusID give branch, customer and the "BrId|CusID" key;
                ' they are read before the second parse below.
                StrBrId = ds.Tables(0).Rows(0).Item("BrId")
                strCusId = ds.Tables(0).Rows(0).Item("CusID")
                strPKID = ds.Tables("TBLCONTROLDEF").Rows(0)("HDU_PK_ID")
                strScrMnVal = ds.Tables(0).Rows(0).Item("BrId") + "|" + ds.Tables(0).Rows(0).Item("CusID")
                'Assigning values to variable
                strTblName = ds.Tables(0).TableName
                ' The key and menu id are written into TBLCONTROL ahead of the delete.
                ds.Tables("TBLCONTROL").Rows(0).Item("ScrMVal") = strScrMnVal
                ds.Tables("TBLCONTROL").Rows(0).Item("MnuID") = StrMnuId
                StrDispFld = ds.Tables("CUS_tCusMst").Rows(0).Item("MemLName")

                objXMLMsg.FuncGetXMLString(strXml, ColnEntVar, ds, strerrmsg, _ScrXmlSchema)

                ' strXml is replaced by the serialized ds, which is what FnDelCusMst receives.
                strXml = objTDll.FnDSToXML(ds)
                objtxn.FuncCreateConnection(strUnqID, strconn)
                objtxn.FuncBeginTransaction(strUnqID, DAComCon.UdtTransactionLevel.ReadUnCommitted)
                blnTranMode = True

                'function call to delete the record
                strResult = objdal.FnCusMstAppChk(strUnqID, StrBrId, strCusId)
                ' The child-record check runs only on the "-1" path of FnCusMstAppChk.
                If strResult = "-1" Then
                    ' Any result other than "-1" means child records block the delete; each row of
                    ' element 1 (ERRORNO, VALUE) adds a VALIDATION message, and the transaction is
                    ' rolled back below.
                    strLclRet = objdal.FnCusChkChildexist(strUnqID, StrBrId, strCusId)
                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If strLclRet(0) <> "-1" Then
                        dsMsg = objTDll.FnXMLToDS(strLclRet(1), "")
                        For IntVald = 0 To dsMsg.Tables(0).Rows.Count - 1
                            strMsg = objTDll.FNReadResource(dsMsg.Tables(0).Rows(IntVald).Item("ERRORNO"), strlang, "MSG")
                            strMsgPrm = clsXMLMessage.FnAssgnMsgParam(dsMsg.Tables(0).Rows(IntVald).Item("VALUE"), strMsg)
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, dsMsg.Tables(0).Rows(IntVald).Item("ERRORNO"), "VALIDATION", strMsgPrm, "")
                            strLclRet(0) = "0"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Next
                    Else

                        ' Unauthorized copies are removed before the master row itself.
                        strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If strLclRet(0) = "-1" Then
                            strLclRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)
                            If strLclRet(0) <> "-1" Then
                                StrCommitFld = "0"
                            End If

                            If strLclRet(0) = "-1" Then
                                strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                                strLclRet(0) = "-1"
                                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            Else
                                ' A failed master delete passes the DAL's own message text through
                                ' as strerrmsg.
                                strerrmsg = strLclRet(1)
                                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                            End If
                        Else
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                            ' Status "1" marks a failed unauthorized-record delete, but only
                            ' element 1 reaches the caller through strAppRet.
                            strLclRet(0) = "1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    End If

                Else
                    ' The same delete sequence as above, without the child check.
                    strLclRet = objuna.FnDelUnAuthRecs(strUnqID, StrMnuId, strScrMnVal, strlang)

                    If strLclRet(0) <> "-1" Then
                        StrCommitFld = "0"
                    End If

                    If strLclRet(0) = "-1" Then

                        strLclRet = objdal.FnDelCusMst(strUnqID, StrMnuId, strXml, strOPRTN, StrBrId, strCusId, strlang)

                        If strLclRet(0) <> "-1" Then
                            StrCommitFld = "0"
                        End If

                        If strLclRet(0) = "-1" Then
                            strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "P002", "PROCESS", objTDll.FNReadResource("P002", strlang, "MSG"), "")
                            strLclRet(0) = "-1"
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        Else
                            strerrmsg = strLclRet(1)
                            strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                        End If

                    Else
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "E001", "validation", objTDll.FNReadResource("E001", strlang, "MSG"), "")
                        strLclRet(0) = "1"
                        strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, ds, strerrmsg)
                    End If
                End If

                ' Clearing blnTranMode after commit or rollback keeps Finally from rolling back a
                ' second time.
                If StrCommitFld = "-1" Then
                    objtxn.FuncCommitTransaction(strUnqID)
                    blnTranMode = False
                    strAppRet(0) = "-1"
                Else
                    objtxn.FuncRollbackTransaction(strUnqID)
                    blnTranMode = False
                    strAppRet(0) = "0"
                End If

                ' Only the XML in element 1 is passed on; the inner status codes ("0", "1") give
                ' way to the commit result in strAppRet(0).
                strAppRet(1) = strLclRet(1)

                ' Sets the return value through the function name; Finally still runs before
                ' control returns.
                FnDeleteFrmDB = strAppRet


            Catch ex As Exception
                Throw
            Finally
                If blnTranMode = True Then
                    objtxn.FuncRollbackTransaction(strUnqID)
                End If
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                Dim coldefval As New Collection
                Dim colparamval As New Collection
                FnAssgnEvToStr(strxml, ColnEntVar, ds)

                objtxn.FuncCreateConnection(strUnqID, strconn)

                If strPurpose = "LCharge" Then
                    ' PrdID from row 0 when present, "Manual" when the value is DBNull or the
                    ' table has no rows; if the column is missing, strPrdId keeps whatever an
                    ' earlier call left in the field.
                    If ds.Tables("CUS_tShrAcctMst").Columns.Contains("PrdID") Then
                        If ds.Tables("CUS_tShrAcctMst").Rows.Count > 0 Then
                            If Not IsDBNull(ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")) Then
                                strPrdId = ds.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                            Else
                                strPrdId = "Manual"
                            End If
                        Else
                            strPrdId = "Manual"
                        End If
                    End If
                    ' Name and value go into two parallel collections in the same order.
                    coldefval.Add("@P_PrdID")
                    colparamval.Add(strPrdId)
                End If
                ' FuncInitComp is called on ObjWELNONO before every list fetch.
                ObjWELNONO.FuncInitComp()
                DsObj = ObjWELNONO.FnRtnListItem(strUnqID, strPurpose, colparamval, coldefval)
                FnRtnListItem = objTDll.FnDSToXML(DsObj)
                Return FnRtnListItem
            Catch ex As Exception
                Throw
            Finally
                objtxn.FuncCloseConnection(strUnqID)
            End Try
        End Function

        ''' <summary>
        ''' Handles a change on the control named by ctrlname: TXTConstCode and CBOCustomerType
        ''' rebuild control flags, TXTPrdID validates the product and fills its charges. Declared
        ''' without a return type, it returns the strLclRet field array as Object.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim dsVC As DataSet
                dsVC = New DataSet
                ' strLclRet is a field; element 0 is reset here, while element 1 is always
                ' replaced at the end.
                strLclRet(0) = "-1"

                FnAssgnEvToStr(xmlstr, ColnEntVar, ds)

                objXMLMsg.FuncGetXMLString(xmlstr, ColnEntVar, dsRtn, strerrmsg, _ScrXmlSchema)
                ' CUS_tCusMst and CUS_tShrAcctMst in dsRtn must have a row; these values are read
                ' for every control, not only the one that changed.
                StrBrId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("BrID")
                strPrdId = dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")
                strCusId = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CusID")
                Dim Consttcode As Object
                Consttcode = dsRtn.Tables("CUS_tCusMst").Rows(0).Item("ConstCode")
                tranmode1 = objtxn.FuncCreateConnection(strUnqID, strconn)

                Dim consti, strMsg1, strMsg2 As String
                ' A valid constitution code gives "I" for Individual and "O" otherwise, and its
                ' type is kept in ConstypeHdn for later product events.
                If Consttcode <> "" And ctrlname = "TXTConstCode" Then
                    dsVC = objTDll.FnXMLToDS(objdal.FuncCUS_sSelConstitution(strUnqID, Consttcode), "")
                    If dsVC.Tables.Count > 0 AndAlso dsVC.Tables(0).Rows.Count > 0 Then

                        If dsVC.Tables(0).Rows(0)("ConstType") = "Individual" Then
                            consti = "I"
                        Else
                            consti = "O"
                        End If
                        dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = dsVC.Tables(0).Rows(0)("ConstType")
                        ' FntaskMember recreates TBLOMTASK, so it must run before Fntask, which
                        ' appends to that table. When CustomerType is neither value, Fntask
                        ' appends to the table the screen sent.
                        If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                            FntaskMember(dsRtn, "Mem")
                        ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then

                            FntaskMember(dsRtn, "NonMem")


                        End If

                        Fntask(dsRtn, , consti)

                    Else
                        ' An unknown code adds V002 naming the ConstCode caption; element 1 holds
                        ' the message until the last line replaces it with the XML.
                        StrtblNm = "CUS_tCusMst"
                        StrFldNm = "ConstCode"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsg1 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg1, "")

                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"

                    End If
                End If

                ' A customer-type change always lays out the controls as for an individual
                ' constitution.
                If ctrlname = "CBOCustomerType" Then


                    If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then


                        FntaskMember(dsRtn, "Mem")
                    ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then
                        FntaskMember(dsRtn, "NonMem")

                    End If
                    Fntask(dsRtn, , "I")


                End If

                If strPrdId <> "" And ctrlname = "TXTPrdID" Then


                    ' Only a valid product ("-1") updates the share fields and charges; otherwise
                    ' V002 names the PrdID caption.
                    strLclRet = objdal.FuncIsValidProduct(strUnqID, strPrdId)
                    If strLclRet(0) = "-1" Then

                        Dim ds_chk_acc_exsists As New DataSet

                        ' HasRepatriate sets WhetherRepatriate and PrdShrtDesc becomes ShrType,
                        ' which the approval branch of FnSetToDB later maps to a share letter. A
                        ' returned table without rows throws at Rows(0).
                        ds_chk_acc_exsists = objTDll.FnXMLToDS(objdal.FuncCUS_sSelShrMemType(strUnqID, dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("PrdID")), "")

                        If ds_chk_acc_exsists.Tables.Count > 0 Then
                            dsRtn.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = ds_chk_acc_exsists.Tables(0).Rows(0).Item("HasRepatriate")
                            dsRtn.Tables("TBLCONTROL").Rows(0).Item("ShrType") = ds_chk_acc_exsists.Tables(0).Rows(0).Item("PrdShrtDesc")

                            ' Reads back the ConstypeHdn saved by an earlier TXTConstCode event.
                            If dsRtn.Tables("TBLCONTROL").Rows(0).Item("ConstypeHdn") = "Individual" Then
                                consti = "I"
                            Else
                                consti = "O"
                            End If
                            If dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Member" Then
                                FntaskMember(dsRtn, "Mem")
                            ElseIf dsRtn.Tables("CUS_tCusMst").Rows(0).Item("CustomerType") = "Non Member" Then

                                FntaskMember(dsRtn, "NonMem")

                            End If
                            Fntask(dsRtn, , consti)

                        End If

                        ' The product's charges come back as XML rows with a ChargeID column.
                        strChargeID = objdal.FnFetchChrgeID(strUnqID, strPrdId)

                        ' Element 0 is compared with the number -1, so the string is converted;
                        ' "-1" matches.
                        If strChargeID(0) = -1 Then
                            dsChrgTmp = objTDll.FnXMLToDS(strChargeID(1), "")
                            ' Clears the previous charge list before the ids are joined into it.
                            dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") = ""
                            For inti = 0 To dsChrgTmp.Tables(0).Rows.Count - 1
                                ' Joins the product's charge ids with "|" in place of what
                                ' ChargeId held; for example, rows C1, C2 and C3 give
                                ' "C1|C2|C3". The single-row test gives the same result as the
                                ' last-row test.
                                If dsChrgTmp.Tables(0).Rows.Count - 1 = inti Or dsChrgTmp.Tables(0).Rows.Count = 1 Then
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID")
                                Else
                                    dsRtn.Tables("CUS_tAcctCharges").Rows(0).Item("ChargeId") += dsChrgTmp.Tables(0).Rows(inti).Item("ChargeID") + "|"
                                End If
                            Next
                        End If

                        strLclRet(0) = "-1"

                    Else
                        StrtblNm = "CUS_tShrAcctMst"
                        StrFldNm = "PrdID"
                        StrMsgParam = clsXMLMessage.FnReadCaption(_ScrXmlCaption, StrtblNm, StrFldNm)
                        strerrmsg1 = objTDll.FNReadResource("V002", strlang, "MSG")
                        strMsg2 = clsXMLMessage.FnAssgnMsgParam(StrMsgParam, strerrmsg1)
                        strerrmsg = objXMLMsg.FuncAppendMessage(strerrmsg, "V002", "VALIDATION", strMsg2, "")

                        strLclRet(1) = strerrmsg
                        strLclRet(0) = "0"
                    End If
                End If



                ' Element 1 becomes the screen XML, replacing any message string set above; those
                ' messages still travel inside it through strerrmsg.
                strLclRet(1) = objXMLMsg.FuncSetXMLString(ColnEntVar, dsRtn, strerrmsg)
                Return strLclRet

            Catch ex As Exception
                Throw

            Finally
                objtxn.FuncCloseConnection(strUnqID)


            End Try


        End Function

        ''' <summary>
        ''' Appends one TBLOMTASK row per personal and dependent-detail control, flags in the order
        ''' enable, visible, read-only, row-hide, clear. Editable with strCons "I": y,y,n,n;
        ''' editable otherwise: n,n,n,y; read-only "I": n,y,y,n; read-only otherwise: n,n,y,y. "U"
        ''' and "H" count as read-only; "AM" first adds TXTConstCode and TXTPrdID as y,y,y. The
        ''' DataSet is changed in place and must already hold TBLOMTASK.
        ''' </summary>
        Public Function Fntask(ByVal ds As DataSet, Optional ByVal strmode As String = "", Optional ByVal strCons As String = "I") As DataSet
            Try
                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If
                If strmode = "AM" Then
                    Call FnTaskGroup(ds, "TXTConstCode", "y", "y", "y", "n", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "y", "n", "n", , True)
                End If


                ' Every other mode, "" included, takes the editable layouts; FnCallFrmUIEvent
                ' always calls with no mode.
                If strmode <> "ReadOnly" Then


                    If strCons = "I" Then
                        Call FnTaskGroup(ds, "CBOEducation", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "y", "y", "n", "n", "n", , True)
                    Else
                        Call FnTaskGroup(ds, "CBOEducation", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "n", "y", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "n", "y", "n", , True)
                    End If
                Else
                    If strCons = "I" Then


                        Call FnTaskGroup(ds, "CBOEducation", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "y", "y", "n", "n", , True)

                    Else
                        Call FnTaskGroup(ds, "CBOEducation", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOOccupation", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOProffession", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOEmployedIn", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOGrade", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTEmployersName", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOHeadofthefamily", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOMaritalStatus", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOSurType", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTMemFatHusLName", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBOTitle", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTInitial_CUS_tDependentDetl", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TXTDepndLName", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "CBODepndReln", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "TTDDepndDOB_TEXT", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "DivGRDDetail", "n", "n", "y", "y", "n", , True)
                        Call FnTaskGroup(ds, "btnAddToGRDDetail", "n", "n", "y", "y", "n", , True)


                    End If

                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds TBLOMTASK from scratch, then adds flag rows for the member and repatriation
        ''' controls by customer type. Tables.Remove throws when ds has no TBLOMTASK, so the screen
        ''' must send one.
        ''' </summary>
        Public Function FntaskMember(ByVal ds As DataSet, Optional ByVal strCusType As String = "", Optional ByVal strmode As String = "") As DataSet
            Try
                Dim dtc As DataColumnCollection
                ds.Tables.Remove("TBLOMTASK")
                ds.Tables.Add("TBLOMTASK")
                Dim myr As DataRow
                ' This blank first row stays empty: FnTaskGroup with IsNewDataRow True always
                ' writes a new row after it.
                myr = ds.Tables("TBLOMTASK").NewRow
                ds.Tables("TBLOMTASK").Rows.Add(myr)
                dtc = ds.Tables("TBLOMTASK").Columns
                With dtc
                    .Add("CTLID", Type.GetType("System.String"))
                    .Add("ENABLE", Type.GetType("System.String"))
                    .Add("VISIBLE", Type.GetType("System.String"))
                    .Add("READONLY", Type.GetType("System.String"))
                    .Add("ROWHIDE", Type.GetType("System.String"))
                    .Add("CLEARCTL", Type.GetType("System.String"))
                    .Add("FOCUSTOCTRL", Type.GetType("System.String"))
                End With
                Dim strDispMemType As String = ""

                ' "Mem" shows member details, "NonMem" hides them; any other value leaves only the
                ' blank row.
                If strCusType = "Mem" Then
                    strDispMemType = "ShowMemDet"
                ElseIf strCusType = "NonMem" Then
                    strDispMemType = "HideMemDet"
                Else
                    strDispMemType = ""
                End If

                If strmode = "U" Then
                    strmode = "ReadOnly"
                End If

                If strmode = "H" Then
                    strmode = "ReadOnly"
                End If

                If strDispMemType = "ShowMemDet" Then
                    ' Read-only mode shows the member controls disabled; any other mode enables
                    ' them.
                    If strmode = "ReadOnly" Then
                        Call FnTaskGroup(ds, "TXTAltID", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTPrdID", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "LBLAcctID", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", "n", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOAcctCyID", "n", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CKLChargeId", "n", "y", "n", "n", "n", , True)
                        ' Only a WhetherRepatriate of exactly "Yes" shows the repatriation
                        ' controls; any other value hides their rows.
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "n", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "y", "n", "n", "n", , True)
                        Else
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "n", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "n", "n", "n", "y", "n", , True)
                        End If


                    Else
                        Call FnTaskGroup(ds, "TXTAltID", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "TXTPrdID", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "LBLAcctID", "y", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "y", "y", "n", "n", , True)
                        Call FnTaskGroup(ds, "CBOAcctCyID", "y", "y", "n", "n", "n", , True)
                        Call FnTaskGroup(ds, "CKLChargeId", "y", "y", "n", "n", "n", , True)
                        If ds.Tables("CUS_tShrAcctMst").Rows(0).Item("WhetherRepatriate") = "Yes" Then
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "y", "y", "n", "n", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "y", "n", "n", "n", , True)
                        Else
                            Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                            Call FnTaskGroup(ds, "TTFTXTConstituent", "y", "n", "n", "y", "n", , True)
                        End If
                    End If
                ElseIf strDispMemType = "HideMemDet" Then
                    ' Non-members get the member controls hidden by row, with account id and
                    ' repatriate flag also read-only.
                    Call FnTaskGroup(ds, "TXTAltID", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTPrdID", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "LBLAcctID", "y", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOWhetherRepatriate", "y", "n", "y", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTRepatriateCountry", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDtOfLeaving_TEXT", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TTDDtOfLandingIndia_TEXT", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTPlaceOfLanding", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CBOAcctCyID", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "TXTConstituent", "y", "n", "n", "y", "n", , True)
                    Call FnTaskGroup(ds, "CKLChargeId", "y", "n", "n", "y", "n", , True)
                End If


            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Must be set before the screen methods run: it is passed to every FuncGetXMLString parse
        ''' and copied to objBL and objdal.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                Return _ScrXmlSchema
            End Get
            Set(ByVal Value As String)
                _ScrXmlSchema = Value
            End Set
        End Property
        ''' <summary>
        ''' Used by FnReadCaption to fill message parameters with field captions, and passed to the
        ''' master update in the approval branch.
        ''' </summary>
        Public Property ScrXmlCaption() As String

            Get
                Return _ScrXmlCaption
            End Get
            Set(ByVal Value As String)
                _ScrXmlCaption = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns the next sequence number for Purpose, taken from the Value column of the first
        ''' row of the XML the sequence object returns.
        ''' </summary>
        Public Function FnSeqNoGen(ByVal strUnqID As String, ByVal Purpose As String, ByVal strlocation As String, Optional ByVal strPrefx As String = "", Optional ByVal strSuffx As String = "") As String
            Try
                Dim strValSeqGetCurVal, strValSeqGetNextVal As String
                With objseq
                    strValSeqGetCurVal = .GetCurrentValue(strUnqID, Purpose, "")
                    ' An empty current value leads to initializing the sequence and fetching its
                    ' next value with the prefix and suffix.
                    If strValSeqGetCurVal = "" Then
                        .InitializeSeqProperties(strUnqID, Purpose, 1, 1, "", "", 1, "", "", "", "", 0)
                        strValSeqGetNextVal = .GetNextValue(strUnqID, Purpose, strPrefx, strSuffx, "")
                        Return objTDll.FnXMLToDS(strValSeqGetNextVal, "").Tables(0).Rows(0)("Value")
                    Else
                        ' An existing sequence is advanced with strlocation instead; the prefix
                        ' and suffix are not passed on this path.
                        strValSeqGetNextVal = .GetNextValue(strUnqID, Purpose, strlocation)
                        Return objTDll.FnXMLToDS(strValSeqGetNextVal, "").Tables(0).Rows(0)("Value")
                    End If
                End With
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes one control's flags into TBLOMTASK. With IsNewDataRow True the index moves past
        ''' the last row and a row is added there, so each call appends; with False the last row is
        ''' overwritten, and an empty table throws at index -1.
        ''' </summary>
        Public Function FnTaskGroup(ByRef dsTask As DataSet, ByVal CtlID As String, Optional ByVal yRnEnable As Char = Nothing, Optional ByVal yRnVisible As Char = Nothing, Optional ByVal yRnReadOnly As Char = Nothing, Optional ByVal yRnRowHide As Char = Nothing, Optional ByVal yRnClearCtl As Char = Nothing, Optional ByVal FocusToCtlID As String = Nothing, Optional ByVal IsNewDataRow As Boolean = False)
            Try
                Dim intI As Integer = dsTask.Tables("TBLOMTASK").Rows.Count - 1
                Dim drwItmTask As DataRow
                If IsNewDataRow = True Then
                    intI = intI + 1
                    If dsTask.Tables("TBLOMTASK").Rows.Count <= intI Then
                        drwItmTask = dsTask.Tables("TBLOMTASK").NewRow
                        dsTask.Tables("TBLOMTASK").Rows.Add(drwItmTask)
                    End If
                End If
                dsTask.Tables("TBLOMTASK").Rows(intI).Item("CTLID") = CtlID
                ' An omitted Char parameter is Nothing, the character with code 0, and is written
                ' as an empty string.
                If yRnEnable <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("ENABLE") = yRnEnable
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("ENABLE") = ""
                End If
                If yRnVisible <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("VISIBLE") = yRnVisible
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("VISIBLE") = ""
                End If
                If yRnReadOnly <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("READONLY") = yRnReadOnly
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("READONLY") = ""
                End If
                If yRnRowHide <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("ROWHIDE") = yRnRowHide
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("ROWHIDE") = ""
                End If
                If yRnClearCtl <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("CLEARCTL") = yRnClearCtl
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("CLEARCTL") = ""
                End If
                ' String comparison treats Nothing and "" alike, so both write an empty
                ' FOCUSTOCTRL.
                If FocusToCtlID <> Nothing Then
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("FOCUSTOCTRL") = FocusToCtlID
                Else
                    dsTask.Tables("TBLOMTASK").Rows(intI).Item("FOCUSTOCTRL") = ""
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Fetches the next value for purpose and branch, then stores it back with SetNextValue.
        ''' With no table or no rows the function ends without a Return and yields Nothing.
        ''' </summary>
        Private Function FnSetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim ds As New DataSet
                Dim dsTemp As New DataSet
                Dim strreturnvalue As String

                With objseq

                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            strreturnvalue = ds.Tables(0).Rows(0)("Value")
                            dsTemp = objTDll.FnXMLToDS(.SetNextValue(strUnqID, strreturnvalue, strPurpose, "", strBrID), "")
                            ' When SetNextValue reports Changed other than "0", its own Value is
                            ' returned instead of the fetched one.
                            If dsTemp.Tables(0).Rows(0).Item("Changed") <> "0" Then
                                strreturnvalue = dsTemp.Tables(0).Rows(0)("Value")
                            End If
                            Return strreturnvalue
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function

        ''' <summary>
        ''' Reads the next value without storing it back; unlike FnSetAutoNum it assumes at least
        ''' one table, and yields Nothing when that table is empty.
        ''' </summary>
        Private Function FnGetAutoNum(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String)
            Try
                Dim ds As New DataSet
                Dim dsTemp As New DataSet
                Dim strreturnvalue As String
                With objseq
                    ds = objTDll.FnXMLToDS(.GetNextValue(strUnqID, strPurpose, strBrID), "")

                    If ds.Tables(0).Rows.Count > 0 Then
                        strreturnvalue = ds.Tables(0).Rows(0)("Value")
                        Return strreturnvalue
                    End If
                End With
            Catch ex As Exception
                Throw
            Finally

            End Try
        End Function
        ''' <summary>
        ''' Stamps audit and approval columns onto the ITEMDET rows of one address XML and returns
        ''' it in attribute form. For NC/GC and A, a FnChkApprv result of "0" gives an automatic
        ''' approval; otherwise NC/GC are marked unapproved and sent to edit, while A is still
        ''' marked approved.
        ''' </summary>
        Private Function FnAssignAddsToDS(ByVal Purp As String, ByVal KeyFldID As String, ByVal SubID As String, ByVal strAddsXml As String, ByVal AccessdDt As String, ByVal AccessdBy As String, ByVal Oprtn As String) As String
            Dim dsAdd As New DataSet
            Dim dtAdd As New DataTable
            Dim stradd(2) As String
            Dim strAddRet As String
            Try
                dsAdd = objTDll.FnXMLToDS(strAddsXml, "")
                If Oprtn = "NC" Or Oprtn = "GC" Then
                    stradd = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If stradd(0) = "0" Then
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' FnAssignToDS skips empty values, so these blanks add the columns when
                        ' missing and leave existing values as they were.
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", "", "ITEMDET")
                        FnAssignToDS(dsAdd, "APPROVE", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "Y", "ITEMDET")
                    End If
                    ' PURPOSE, ID and SUBID are set only on the NC/GC and A paths.
                    FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
                ElseIf Oprtn = "MC" Then
                    ' MC sets the modification fields only; every operation, including ones not
                    ' listed here, gets CRTDBY and CRTDDT below.
                    FnAssignToDS(dsAdd, "LSTMODBY", AccessdBy, "ITEMDET")
                    FnAssignToDS(dsAdd, "LSTMODDT", AccessdDt, "ITEMDET")
                ElseIf Oprtn = "A" Then
                    stradd = objuna.FnChkApprv(strUnqID, StrMnuId)
                    If stradd(0) = "0" Then
                        FnAssignToDS(dsAdd, "LSTAPPRVDBY", "Auto", "ITEMDET")
                        FnAssignToDS(dsAdd, "LSTAPPRVDDT", AccessdDt, "ITEMDET")
                        FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                    Else
                        ' Without automatic approval the approval flags are still written, but the
                        ' approver and date columns are not.
                        FnAssignToDS(dsAdd, "APPROVE", "Y", "ITEMDET")
                        FnAssignToDS(dsAdd, "REJECT", "N", "ITEMDET")
                        FnAssignToDS(dsAdd, "SENDTOEDIT", "N", "ITEMDET")
                    End If
                    FnAssignToDS(dsAdd, "PURPOSE", Purp, "ITEMDET")
                    FnAssignToDS(dsAdd, "ID", KeyFldID, "ITEMDET")
                    FnAssignToDS(dsAdd, "SUBID", SubID, "ITEMDET")
                End If
                FnAssignToDS(dsAdd, "CRTDBY", AccessdBy, "ITEMDET")
                FnAssignToDS(dsAdd, "CRTDDT", AccessdDt, "ITEMDET")
                strAddRet = objTDll.FnXMLInAttrFrmt(dsAdd)
                Return strAddRet
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' TblNumber is a String, so Tables(TblNumber) finds a table by name; the default "0" is a
        ''' name, not index 0, and every call here passes "ITEMDET". A missing column is added as
        ''' String; a non-empty value is written to every row, an empty one to none.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, Optional ByVal TblNumber As String = "0")
            Try
                Dim IntRow As Integer
                If DSet.Tables(TblNumber).Columns.Contains(ItmName) = False Then
                    DSet.Tables(TblNumber).Columns.Add(ItmName, Type.GetType("System.String"))
                    For IntRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                        If ItmVal <> "" Then
                            DSet.Tables(TblNumber).Rows(IntRow).Item(ItmName) = ItmVal.ToString
                        End If
                    Next
                Else
                    If ItmVal <> "" Then
                        ' When the column already exists, every row is written, as when the
                        ' column is new.
                        For IntRow = 0 To DSet.Tables(TblNumber).Rows.Count - 1
                            DSet.Tables(TblNumber).Rows(IntRow).Item(ItmName) = ItmVal.ToString
                        Next
                    End If
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Always adds the column, so a name already present in table 0 throws; only row 0 is
        ''' written, and the table must have it.
        ''' </summary>
        Private Function FnAssignToDSAdd(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            Try
                DSet.Tables(0).Columns.Add(ItmName, Type.GetType("System.String"))
                DSet.Tables(0).Rows(0).Item(ItmName) = ItmVal.ToString
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Finds the column by scanning names with exact string comparison and adds it as String
        ''' when not found; callers pass DataRow items as the String value, so each is converted on
        ''' the way in.
        ''' </summary>
        Private Function FnAssignToDSApp(ByRef DSet As DataSet, ByVal strItmName As String, ByVal strItmVal As String, Optional ByVal StrTblNum As String = "0")
            Dim B_Chk As Boolean = False
            Try
                Dim intCol As Integer
                For intCol = 0 To DSet.Tables(StrTblNum).Columns.Count - 1
                    If DSet.Tables(StrTblNum).Columns(intCol).ColumnName = strItmName Then
                        B_Chk = True
                        Exit For
                    End If
                Next
                If B_Chk = False Then
                    DSet.Tables(StrTblNum).Columns.Add(strItmName, Type.GetType("System.String"))
                End If
                ' A non-empty value goes to every row of the named table; an empty value leaves
                ' all rows as they were.
                For intCol = 0 To DSet.Tables(StrTblNum).Rows.Count - 1
                    If strItmVal <> "" Then
                        DSet.Tables(StrTblNum).Rows(intCol).Item(strItmName) = strItmVal.ToString
                    End If

                Next
            Catch ex As Exception
                Throw
            Finally
            End Try
        End Function
    End Class

End Namespace
