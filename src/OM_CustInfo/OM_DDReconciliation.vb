' Serves a screen whose entry points each take an XML string holding event variables and screen
' tables, and return a string array. Element 0 is a status: "-1" for success and "0" for failure
' in the paths shown. Element 1 is the screen XML with any appended messages. Every entry point
' except FnRtnListItem first calls FnAssgnEvToStr, which fills the shared fields for mode, user,
' screen, language, table name, connection string and the strunqid key. Every objDATxn call then
' uses that key to reach the same connection and transaction. The writes in FnSetToDB and
' FnUpdateInstDet run in a transaction whose open state is tracked in TxnFlag, and each Finally
' rolls back while that flag is True. All call state lives in instance fields that each call
' overwrites, so two calls running at once on one instance would share and clobber it.
Imports System.Xml
Imports TTDataAccess.FRW.TTDataAccess
Imports WELNONOFRW.FRW.TTSeqCreator
Imports WELNONO.BRValidation
Imports WELNONOFRW.FRW.TTDraft
Imports WELNONO.DAL_CustInfo
Imports WELNONOFRW.FRW.TTXMLMessage
Imports WELNONO.DAL_WELNONO
Imports WELNONO.WELNONOGEN
Imports WELNONOFRW.FRW.TTDeveloper
Imports WELNONOFRW.FRW.TTUnAuthorized
Imports WELNONO.BL_CustInfo
Imports TTDataAccess.FRW
Namespace OM_CustInfo

    ''' <summary>
    ''' Holds the datasets, helper objects and strings that its methods pass between each other. It
    ''' exposes the screen schema, the captions and the parent screen values as properties.
    ''' </summary>
    Public Class OM_DDReconciliation

        ''' <summary>
        ''' Starts as an empty ERRMSG element and grows through FuncAppendMessage. Nothing in this
        ''' class sets it back to the empty element, so messages appended in one call are still in
        ''' it on the next call made on the same instance.
        ''' </summary>
        Dim StrErrMsg As String = "<ERRMSG></ERRMSG>"
        Private _ScrXmlSchema As String
        Private _ScrXmlCaption As String
        ''' <summary>
        ''' strunqid is built in FnAssgnEvToStr from user id, screen id and event date-time, and it
        ''' names the connection for every objDATxn call. strconn is read from configuration in the
        ''' same place.
        ''' </summary>
        Dim strscreenxml, strconn, strunqid As String
        ''' <summary>
        ''' Declared with upper bound 2, so it has three elements (0 to 2). Several methods return
        ''' this field array, while FnFetchFrmDB declares a local array with the same name that
        ''' hides it.
        ''' </summary>
        Dim StrRet(2), strdraft, strstatus As String
        ''' <summary>
        ''' StrLclRet is replaced wholesale by the array a data-access call returns, and its element
        ''' 0 is then checked for "0" or "-1".
        ''' </summary>
        Dim StrLclRet(2), StrLclBR(2) As String
        Dim strmode, strCrtdBy As String
        Dim strDtTime As String
        Dim strScrChangXML As String
        Dim strScrMVal, strScrID, strUsrID As String

        Dim strKyFlds, strPKID As String
        Dim strTblName As String
        Dim strid, strMsgID, strlinkid, stropbrid As String
        Dim strdispfld As String = ""
        Dim strtxnflag, strMnuID As String
        ''' <summary>
        ''' Data-access object used for the instance-detail update and the two selects that fill the
        ''' grid.
        ''' </summary>
        Dim objdal As New DAL_DDReconciliation

        Dim objxmlmsg As New clsXMLMessage
        Dim objsys As New clsWELNONO
        Dim objWELNONOGEN As New clsWELNONOGEN
        Dim strxml, strxml2, strlogtime As String
        Dim colnEntVar() As Collection
        Dim ObjWELNONO As New clsWELNONO
        Dim objtheysdll As New StrManip
        Dim objdraft As New DAL_Draft
        Dim objuna As New WELNONOFRW.FRW.TTUnAuthorized.TTUnAuthorized

        ''' <summary>
        ''' Connection and transaction manager. Every call to it passes strunqid, so create, begin,
        ''' commit, rollback and close all act on one connection per unpacked request.
        ''' </summary>
        Dim objDATxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        Dim objthedll As New StrManip
        Dim objconfig As New WELNONOFRW.FRW.CBS_Config.CBS_Config
        Dim objbl As New BL_DDReconciliation
        Dim objSeqGen As New DAComCon_SeqCreator

        Dim strLang As String

        Dim objbr As New ClsBRValidation
        Dim objtxn As New TTDataAccess.FRW.TTDataAccess.DAComCon

        Dim dsRtn As New DataSet

        Dim dss As New DataSet
        Dim dsnew As New DataSet
        Dim dsobj As New DataSet
        Dim dsapp As New DataSet
        Dim dsby As New DataSet
        Dim dsdraft As New DataSet
        Dim ds As New DataSet
        Dim dsHis As New DataSet
        Dim dssel As New DataSet
        Dim dsun As New DataSet
        Dim dssnew As New DataSet
        Dim dt As New DataTable

        ''' <summary>
        ''' Set to True right after a transaction begins and back to False right after commit or
        ''' rollback. The Finally blocks read it so that an exception in between still ends in a
        ''' rollback.
        ''' </summary>
        Dim TxnFlag As Boolean
        Dim StrMsgParam As String
        Dim strerrmsg1 As String
        Dim strBrID, strPrdID, strAcctID As String

        Dim strmsgparam1, strmsgparam2 As String
        Private _ParentMnuId As String
        Private _ParentScrId As String
        Private _ParentXML As String
        Dim strerrmsgBR As String

        ''' <summary>
        ''' Unpacks the request into dsobj and clears the DataGrid1 cell of TBLCONTROL. It builds
        ''' the strScrMVal key from the main table and passes the screen schema and captions on to
        ''' the business-layer object. The connection it opens is closed in Finally.
        ''' </summary>
        Public Function FnFetchFrmDB(ByVal XMLStr As String, Optional ByVal blnAllowOverride As Boolean = False) As String()
            Try
                Dim StrRet(2) As String
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strunqid, strconn)

                dsobj.Tables("TBLCONTROL").Rows(0)("DataGrid1") = ""
                ' Joins three columns of the main table's first row with "|". For example, BrID
                ' "B1", FromChqDt "D1" and ToChqDt "D2" give "B1|D1|D2". Each of these columns
                ' must exist in table strTblName, or the indexer throws.
                strScrMVal = dsobj.Tables(strTblName).Rows(0)("BrID") + "|" + dsobj.Tables(strTblName).Rows(0)("FromChqDt") + "|" + dsobj.Tables(strTblName).Rows(0)("ToChqDt")
                Dim ip As String = dsobj.Tables("TBLCONTROL").Rows(0)("SpcrBnkNme")
                ds = objthedll.FnXMLToDS(strscreenxml, "")
                objbl.ScrXmlSchema = ScrXmlSchema
                objbl.ScrXmlCaption = ScrXmlCaption

                ' Rebuilds the request XML from the collection of event variables and the reparsed
                ' ds, carrying the current StrErrMsg along.
                XMLStr = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Dim op1 As String = ds.Tables(0).Rows(0)("BrID")
                Dim op2 As String = ds.Tables(0).Rows(0)("BusinessDt")
                Dim op4 As String = ds.Tables(0).Rows(0)("FromChqDt")
                Dim op5 As String = ds.Tables(0).Rows(0)("ToChqDt")
                Dim op3 As String = ds.Tables(0).Rows(0)("EcsID")


                Select Case strmode
                    Case "N"
                    Case "M"
                    Case "U"
                    Case "V"
                    Case "H"
                End Select

            Catch ex As Exception
            Finally
                ' Runs on both the normal and the exception path, so the connection opened for
                ' this request does not outlive the call.
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
#Region "SetToDB"
        ''' <summary>
        ''' Only mode "ZC" writes anything. Every mode ends by serialising dsobj with the
        ''' accumulated messages into element 1 of the returned array.
        ''' </summary>
        Public Function FnSetToDB(ByVal XMLStr As String, Optional ByVal AllowOverride As Boolean = False) As String()
            Try
                Dim dsTemp As New DataSet
                FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                objDATxn.FuncCreateConnection(strunqid, strconn)
                ' Keeps the screen XML of the unpacked tables in a field that other methods reuse.
                strscreenxml = objthedll.FnDSToXML(dsobj)

                Select Case strmode

                    Case "ZC"

                        Dim dsobjTemp As New DataSet
                        FnAssgnEvToStr(XMLStr, colnEntVar, dsobj)
                        ' Loads the request into the field ds against ScrXmlSchema, so ds holds
                        ' the full set of screen tables, TBLOMTASK among them.
                        objxmlmsg.FuncGetXMLString(XMLStr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)
                        Dim dssTemp As New DataSet
                        Dim strxmlTemp As String
                        strscreenxml = objthedll.FnDSToXML(ds)
                        ' The copy keeps ds itself whole. DataTableCollection.Remove throws
                        ' ArgumentException when no table named TBLOMTASK exists, so the request
                        ' must carry that table.
                        dsnew = ds.Copy()
                        dsnew.Tables.Remove("TBLOMTASK")
                        ' FnDSToXML escapes angle brackets inside string values; the update reads
                        ' the grid's XML from the text of DataGrid1.
                        strxmlTemp = objthedll.FnDSToXML(dsnew)

                        objDATxn.FuncCreateConnection(strunqid, strconn)
                        ' The flag is raised straight after the begin call. Any exception from the
                        ' update then leaves it True, and Finally rolls back.
                        objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.Wait)
                        TxnFlag = True

                        ' The update receives the whole dataset except TBLOMTASK as XML. Element 0
                        ' of its result decides between rollback and commit.
                        StrLclRet = objdal.FnREM_sUpdateInstDetails(strunqid, strxmlTemp)

                        ' On "0" the transaction is rolled back and the flag is cleared, so
                        ' Finally does not roll back a second time. The method returns the
                        ' data-access array, with its "0" status kept and element 1 swapped for
                        ' the screen XML.
                        If StrLclRet(0) = "0" Then
                            objDATxn.FuncRollbackTransaction(strunqid)
                            TxnFlag = False
                            ' Two message parameters are joined with "|" and placed into the V007
                            ' resource text. For example, caption "C" gives "C|six months from
                            ' current date." The caption comes from ScrXmlCaption, so that
                            ' property has to be set for it to resolve.
                            strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                            strmsgparam2 = "six months from current date."
                            strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                            StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                            StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                            Return StrLclRet

                        End If

                        ' Commit comes first and the flag is cleared after it, so a successful
                        ' commit is never followed by the rollback in Finally.
                        objDATxn.FuncCommitTransaction(strunqid)
                        TxnFlag = False
                        ' Only this path copies the data-access status into the returned array.
                        StrRet(0) = StrLclRet(0)

                        ' The P001 process message is appended to StrErrMsg. Element 1 is then
                        ' replaced below by the complete screen XML, which carries that message
                        ' inside it.
                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                        StrLclRet(1) = StrErrMsg

                End Select

                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(1) = StrLclRet(1)

                Return StrRet
            Catch ex As Exception
                ' Rethrows with the original stack trace. Finally still rolls back an open
                ' transaction and closes the connection.
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If

                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
#End Region
#Region "Delete"
        ''' <summary>
        ''' Reads AssetCode from the main table before it checks the mode, so that column must exist
        ''' whatever the operation. A transaction is opened only in mode "D". The returned array
        ''' always has status "-1".
        ''' </summary>
        Public Function FnDeleteFrmDB(ByVal strXML As String, Optional ByVal blnAllowOverride As Boolean = False)
            Try
                Dim blnAssetFnd As Boolean
                Dim RowId As Integer
                Dim strAssetCode, strAttrVal, strActSts As String
                Dim strDelXml As String
                blnAssetFnd = False

                FnAssgnEvToStr(strXML, colnEntVar, dsobj)
                strAssetCode = dsobj.Tables(strTblName).Rows(0)("AssetCode")
                If strmode = "D" Then
                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.Wait)
                    TxnFlag = True
                    ' strscreenxml is whatever an earlier call on this instance stored. This
                    ' method does not set it.
                    ds = objthedll.FnXMLToDS(strscreenxml, "")

                    strDelXml = objthedll.FnDSToXML(ds)
                    objdal.ScrXmlSchema = ScrXmlSchema
                    strActSts = "Y"
                    ' Commits only when StrLclRet(0) is already "-1". Otherwise TxnFlag stays True
                    ' and Finally rolls the transaction back.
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

                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                Dim newArr(2) As String
                newArr(0) = "-1"
                newArr(1) = StrLclRet(1)
                ' Element 0 is "-1" and element 1 the screen XML. Element 2 of the three-element
                ' array stays Nothing.
                Return newArr
            Catch ex As Exception
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If

                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
#End Region

#Region "Commonfunctions"
        ''' <summary>
        ''' Adds a string column to the first table and sets it in row 0. Columns.Add throws
        ''' DuplicateNameException if the column already exists, and the table must have at least
        ''' one row.
        ''' </summary>
        Private Function FnAssignToDS(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String)
            'Add the column and set its value
            Try
                DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                DSet.Tables(0).Rows(0)(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Unlike FnAssignToDS, it first scans the columns by exact name and adds the column only
        ''' when none matches, so repeated calls for the same name are allowed. It then writes to
        ''' row RowID, which must be less than the row count.
        ''' </summary>
        Private Function FnAssignToDS1(ByRef DSet As DataSet, ByVal ItmName As String, ByVal ItmVal As String, ByVal RowID As Integer)
            Dim blnExstCol As Boolean = False
            Dim objCol As New DataColumn
            ' CHECK FOR COLUMN 
            Try
                For i As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                    If DSet.Tables(0).Columns(i).ColumnName = ItmName Then
                        blnExstCol = True
                        Exit For
                    End If
                Next
                If blnExstCol = False Then
                    DSet.Tables(0).Columns.Add(ItmName, System.Type.GetType("System.String"))
                End If
                ' ToString on a Nothing value throws NullReferenceException, and that exception
                ' goes to the caller through the Catch that rethrows it.
                DSet.Tables(0).Rows(RowID)(ItmName) = ItmVal.ToString

            Catch ex As Exception
                Throw
            End Try
        End Function

#End Region
#Region "properties"
        ''' <summary>
        ''' Passed to FuncGetXMLString in every unpack and in the per-method reloads, so callers set
        ''' it before invoking any entry point.
        ''' </summary>
        Public Property ScrXmlSchema() As String
            Get
                ScrXmlSchema = _ScrXmlSchema
            End Get
            Set(ByVal value As String)
                _ScrXmlSchema = value
            End Set
        End Property
        Public Property ParentScrId() As String
            Get
                Return _ParentScrId
            End Get
            Set(value As String)
                _ParentScrId = value
            End Set
        End Property
        Public Property ParentMnuId() As String
            Get
                Return _ParentMnuId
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
        ''' Two parse passes run over the same XML. The first, with the schema, loads the screen
        ''' tables into DS and fills the collection of event variables. The second loads the
        ''' event-variable table into dsTmp, whose first row gives mode, user, screen, menu, times
        ''' and language. Each ev column must be present, and a missing one throws
        ''' ArgumentException.
        ''' </summary>
        Private Function FnAssgnEvToStr(ByVal strXML As String, ByRef Coln() As Collection, ByRef DS As DataSet)
            Try
                'assgn xml to dataset
                Dim dsTmp As New DataSet
                ' DS is ByRef, so the caller's dataset, usually dsobj, is swapped for a fresh
                ' object on every unpack instead of being merged into.
                DS = New DataSet

                objxmlmsg.FuncGetXMLString(strXML, colnEntVar, DS, StrErrMsg, ScrXmlSchema)
                objxmlmsg.FuncGetXMLString(strXML, dsTmp, DS, StrErrMsg)
                strScrID = dsTmp.Tables(0).Rows(0)("evScrId")
                strUsrID = dsTmp.Tables(0).Rows(0)("evUsrId")
                strmode = dsTmp.Tables(0).Rows(0)("evOprtnTag")
                strMnuID = dsTmp.Tables(0).Rows(0)("evMnuId")
                strlogtime = dsTmp.Tables(0).Rows(0)("evLogTime")
                strDtTime = dsTmp.Tables(0).Rows(0)("evDateTime")
                strLang = dsTmp.Tables(0).Rows(0)("evUsrBrwLang")

                ' The main table is taken to be the first table that the schema-driven load
                ' produced. Methods that index strTblName depend on that order.
                strTblName = DS.Tables(0).TableName
                ' Concatenated with no separator. For example, user "U1", screen "S1" and
                ' date-time "T1" give the key "U1S1T1".
                strunqid = strUsrID + strScrID + strDtTime
                strconn = objconfig.GetCnStr
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Builds the list from strPurpose and from the strunqid left by the last unpacked request,
        ''' because this method does not unpack strxml or open a connection. Its result overwrites
        ''' the field ds.
        ''' </summary>
        Public Function FnRtnListItem(ByVal strPurpose As String, ByVal strxml As String) As String
            Try
                ds = New DataSet
                ObjWELNONO.FuncInitComp()
                ds = ObjWELNONO.FnRtnListItem(strunqid, strPurpose, Nothing, Nothing)
                Return objthedll.FnDSToXML(ds)
            Catch ex As Exception
                Throw
            End Try
        End Function
#End Region
        ''' <summary>
        ''' Loads the request into a local dataset named DETAIL that hides the field ds. It returns
        ''' "-1" with that dataset serialised, and opens and closes a connection with no data call
        ''' in between.
        ''' </summary>
        Public Function FnInitPage(ByVal strxml As String, Optional ByVal blnAllowOverride As Boolean = False) As String()

            Try
                Dim ds As DataSet = New DataSet
                Dim strRet(2) As String

                ds.DataSetName = "DETAIL"
                FnAssgnEvToStr(strxml, colnEntVar, dsobj)
                objxmlmsg.FuncGetXMLString(strxml, colnEntVar, ds, StrErrMsg, ScrXmlSchema)
                objDATxn.FuncCreateConnection(strunqid, strconn)
                strRet(0) = "-1"
                strRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                Return strRet

            Catch ex As Exception
                Throw
            Finally
                objDATxn.FuncCloseConnection(strunqid)
            End Try
        End Function
#Region "For Additional Button Click Call UI change xml"


        ''' <summary>
        ''' Does work only when ctrlname is "BTNFilter". The filter values come from four tables:
        ''' branch from the event variables, lodgement date, clearing and block types from
        ''' TBLCONTROL, and bank id. On any other control name, element 0 of strRes stays Nothing
        ''' and is returned as the status.
        ''' </summary>
        Public Function FnCallFrmUIEvent(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim dss As DataSet = New DataSet
                Dim BlckType As String
                Dim ClrType As String
                Dim BrId As String
                Dim BnkID As String
                Dim strRes(2) As String
                Dim LodgeDt As String


                FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)

                If ctrlname = "BTNFilter" Then
                    ' Loads the event-variable table into dss to read evBrId, a value that
                    ' FnAssgnEvToStr does not keep in a field.
                    objxmlmsg.FuncGetXMLString(xmlstr, dss, ds, StrErrMsg)
                    BrId = dss.Tables(0).Rows(0)("evBrId")
                    LodgeDt = ds.Tables("BRS_tOWClrEntryHdr").Rows(0)("LodgementDate")
                    ClrType = ds.Tables("TBLCONTROL").Rows(0)("ClrType")
                    BlckType = ds.Tables("TBLCONTROL").Rows(0)("BlckType")
                    BnkID = ds.Tables("BRS_tOBanks").Rows(0)("BnkID")

                    strscreenxml = objthedll.FnDSToXML(ds)
                    Dim dsitem As New DataSet

                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    ' The connection is opened only inside this branch, just before the select
                    ' that needs it.
                    strRes = objdal.FnBRS_sSelInstDetails(strunqid, BrId, LodgeDt, ClrType, BlckType, BnkID)

                    If strRes(0) = "-1" Then
                        dsitem = objthedll.FnXMLToDS(strRes(1), "")
                        ' dsobj is renamed here, but the returned XML is built from ds. The
                        ' renaming therefore does not reach the response.
                        dsobj.Tables(0).TableName = "ITEMDET"
                        dsobj.DataSetName = "NewDataSet"
                        ' The selected rows are stored as attribute-format XML text in one cell of
                        ' TBLCONTROLDEF, so the grid's contents travel inside the screen XML as a
                        ' string.
                        ds.Tables("TBLCONTROLDEF").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsitem)

                        ' The value is pairs joined by "#", each pair split by "|". FnFetchInstDet
                        ' sets the same pairs plus "L|Y".
                        ds.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "C|Y#Z|Y"


                    Else

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        strRes(1) = StrErrMsg
                        StrErrMsg = strRes(1)
                        ' Any status other than "-1" from the select becomes "0" with a V017
                        ' validation message. Element 1 is rebuilt below from ds in both branches.
                        strRes(0) = "0"


                    End If


                End If
                ' Both branches finish here, so the response always carries the current ds and
                ' every message appended so far.
                strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                StrRet(1) = strRes(1)
                StrRet(0) = strRes(0)

                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)


            End Try

        End Function
        ''' <summary>
        ''' Follows the same flow as FnCallFrmUIEvent, but all five filters come from TBLCONTROL:
        ''' BrID, Fromdt, Todt, Bankcode and TXTInstNum. The rows come from objdal.FnFetchInstDet.
        ''' Only "BTNFilter" triggers the select.
        ''' </summary>
        Public Function FnFetchInstDet(ByVal xmlstr As String, ByVal ctrlname As String, ByVal Eventname As String, Optional ByVal AllowOverride As Boolean = False)
            Try
                Dim dsitems As DataSet = New DataSet
                Dim FDT, TDT As String
                Dim BrId As String
                Dim BnkCode As String
                Dim dss As DataSet = New DataSet
                Dim strRes(2) As String
                Dim InstNum As String

                FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)
                ' Reset before the branch, so a failed or skipped select leaves an empty dataset
                ' and not rows from an earlier call.
                dsitems = New DataSet
                If ctrlname = "BTNFilter" Then
                    BrId = ds.Tables("TBLCONTROL").Rows(0)("BrID")
                    FDT = ds.Tables("TBLCONTROL").Rows(0)("Fromdt")
                    TDT = ds.Tables("TBLCONTROL").Rows(0)("Todt")
                    BnkCode = ds.Tables("TBLCONTROL").Rows(0)("Bankcode")
                    InstNum = ds.Tables("TBLCONTROL").Rows(0)("TXTInstNum")
                    strscreenxml = objthedll.FnDSToXML(ds)
                    objDATxn.FuncCreateConnection(strunqid, strconn)
                    strRes = objdal.FnFetchInstDet(strunqid, BrId, FDT, TDT, BnkCode, InstNum)
                    If strRes(0) = "-1" Then
                        dsitems = objthedll.FnXMLToDS(strRes(1), "")
                        dsobj.Tables(0).TableName = "ITEMDET"
                        dsobj.DataSetName = "NewDataSet"
                        ' The grid cell gets the result in the attribute format that the
                        ' instance-detail update later reads back.
                        ds.Tables("TBLCONTROLDEF").Rows(0)("DataGrid1") = objthedll.FnXMLInAttrFrmt(dsitems)
                        ds.Tables("TBLCONTROLDEF").Rows(0)("DynTlBrChange") = "C|Y#Z|Y#L|Y"
                    Else

                        StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V017", "VALIDATION", objthedll.FNReadResource("V017", strLang, "MSG"), "")
                        strRes(1) = StrErrMsg
                        StrErrMsg = strRes(1)
                        strRes(0) = "0"
                    End If
                End If
                strRes(1) = objxmlmsg.FuncSetXMLString(colnEntVar, ds, StrErrMsg)
                StrRet(1) = strRes(1)
                StrRet(0) = strRes(0)

                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If
                objDATxn.FuncCloseConnection(strunqid)

            End Try

        End Function

        ''' <summary>
        ''' The caller supplies dsupd. Its XML is what gets sent to the update, not the screen
        ''' tables in ds.
        ''' </summary>
        Public Function FnUpdateInstDet(ByVal xmlstr As String, ByVal dsupd As DataSet) As String()

            ' Uses the same transaction pattern as the "ZC" mode of FnSetToDB. The copy without
            ' TBLOMTASK is still built, so ds must contain that table even though dsupd supplies
            ' the update XML.
            Try
                FnAssgnEvToStr(xmlstr, colnEntVar, dsobj)
                objxmlmsg.FuncGetXMLString(xmlstr, colnEntVar, ds, StrErrMsg, ScrXmlSchema)
                Dim dsTemp As New DataSet
                Dim strxmlTempnew As String
                strscreenxml = objthedll.FnDSToXML(ds)
                dsnew = ds.Copy()
                dsnew.Tables.Remove("TBLOMTASK")
                strxmlTempnew = objthedll.FnDSToXML(dsupd)

                objDATxn.FuncCreateConnection(strunqid, strconn)
                objDATxn.FuncBeginTransaction(strunqid, DAComCon.UdtTransactionLevel.Wait)
                TxnFlag = True

                ' Element 0 of the result is the only signal checked. "0" rolls back, and any
                ' other value is committed.
                StrLclRet = objdal.FnREM_sUpdateInstDetails(strunqid, strxmlTempnew)

                ' On failure the V007 message with the cheque-date caption is appended, and the
                ' array is returned with its "0" status after rollback.
                If StrLclRet(0) = "0" Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                    TxnFlag = False
                    strmsgparam1 = clsXMLMessage.FnReadCaption(ScrXmlCaption, "SAM_tPDC", "ChequeDt")
                    strmsgparam2 = "six months from current date."
                    strmsgparam1 = clsXMLMessage.FnAssgnMsgParam(strmsgparam1 + "|" + strmsgparam2, objthedll.FNReadResource("V007", strLang, "MSG"))
                    StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "V007", "PROCESS", strmsgparam1, "")
                    StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                    Return StrLclRet
                End If

                ' The flag is cleared only after a successful commit, so Finally rolls back only
                ' when an exception arrives before this point.
                objDATxn.FuncCommitTransaction(strunqid)
                TxnFlag = False

                StrErrMsg = objxmlmsg.FuncAppendMessage(StrErrMsg, "P001", "PROCESS", objthedll.FNReadResource("P001", strLang, "MSG"), "")
                StrLclRet(1) = StrErrMsg
                StrLclRet(1) = objxmlmsg.FuncSetXMLString(colnEntVar, dsobj, StrErrMsg)
                StrRet(1) = StrLclRet(1)
                Return StrRet

            Catch ex As Exception
                Throw
            Finally
                If TxnFlag = True Then
                    objDATxn.FuncRollbackTransaction(strunqid)
                End If

                objDATxn.FuncCloseConnection(strunqid)

            End Try

        End Function

#End Region
        ''' <summary>
        ''' Supplies the caption lookup for the V007 message parameters, and FnFetchFrmDB forwards
        ''' it to the business-layer object.
        ''' </summary>
        Public Property ScrXmlCaption() As String
            Get
                ScrXmlCaption = _ScrXmlCaption
            End Get
            Set(ByVal value As String)
                _ScrXmlCaption = value
            End Set
        End Property
    End Class

End Namespace
