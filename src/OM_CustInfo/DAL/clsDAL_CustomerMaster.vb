Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The customer master of the customer screens (OM_CustomerMaster and the screens that copy its
''' code): CUS_tCusMst keyed by BrID and CusID, with the customer's share account (CUS_tShrAcctMst,
''' AcctID = CusID), dependants (CUS_tDependentDetl, from the grid in
''' CUS_tGeneral/Detail_GrdXml), submitted identities (CUS_tMemSubmittedId, from
''' CUS_tMemTypes/Description_GrdXml) and charges (CUS_tAcctCharges, one row for each id of the
''' screen's "C1|C2" ChargeID). Approve "N": new and waiting for approval, "Y": approved; SendToEdit
''' "Y" while a change waits in the approval queue. Each approved version that a change replaces is
''' kept in the tables' _H twins under one HistID. Calls answer "-1" for done, "0" for not, with
''' DataSet XML or an ERRMSG in (1). The employee, pay, investment and asset DALs inherit it also
''' for its helpers (FnFetch, FnSelect, FnMsg, FnXMLRow, FnNum).
''' </summary>
Public Class clsDAL_CustomerMaster
    Protected ReadOnly objTxn As New DAComCon
    Protected ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Protected ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Private ReadOnly objCom As New WELNONO.CUS.DAL.clsDAL_CusComFunctions
    Private ReadOnly objAdd As New WELNONOFRW.FRW.TTParty.DAL_Address
    Private ReadOnly objSeq As New WELNONOFRW.FRW.TTSeqCreator.DAComCon_SeqCreator
    Protected Const MstTable As String = "CUS_tCusMst"
    Protected Const CusWhere As String = " WHERE BrID = @Br AND CusID = @Cus"
    ''' <summary>The sequence a share product's account numbers come from, as the share account screen's save takes it (SAM_tPrdMst).</summary>
    Protected Const ShrPurpose As String = "CASE WHEN substr(PrdShrtDesc, 1, 1) = 'A' THEN 'ASHR' ELSE 'BSHR' END"
    Protected Const StatusCols As String = "Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstModBy, LstModDt, LstApprvdBy, LstApprvdDt"
    ''' <summary>The tables of a customer besides the master, each keyed by BrID and CusID.</summary>
    Protected Shared ReadOnly ChildTables() As String = {"CUS_tShrAcctMst", "CUS_tDependentDetl", "CUS_tMemSubmittedId", "CUS_tAcctCharges"}
    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' "-1" with the rows of a select as DataSet XML, "0" when it found none.
    ''' </summary>
    Protected Function FnFetch(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Return objTxn.FuncGetResult(strUnqID, strSQL, "-1", "0", arrParam)
    End Function

    ''' <summary>
    ''' "-1" with the rows of a select as DataSet XML, "0" with its empty table when it found none.
    ''' </summary>
    Protected Function FnSelect(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Dim dsSel As DataSet = objTxn.FuncGetDataSet(strUnqID, strSQL, arrParam)
        Return DAComCon.FuncResult(If(dsSel.Tables(0).Rows.Count > 0, "-1", "0"), objTdll.FnDSToXML(dsSel))
    End Function

    ''' <summary>
    ''' The first row of element strTable of the screen XML (ENTITY for the entity values, TBLCONTROL
    ''' for the screen's fields), its child elements as columns; the columns in arrSet (name, value
    ''' pairs) are added or set.
    ''' </summary>
    Protected Function FnXMLRow(ByVal strXML As String, ByVal strTable As String, ByVal ParamArray arrSet() As Object) As DataRow
        Dim drRow As DataRow = objTdll.FnXMLTableToDS(strXML, strTable).Tables(0).Rows(0)
        For i As Integer = 0 To arrSet.Length - 2 Step 2
            If Not drRow.Table.Columns.Contains(arrSet(i)) Then drRow.Table.Columns.Add(arrSet(i), GetType(String))
            drRow(arrSet(i)) = arrSet(i + 1)
        Next
        Return drRow
    End Function

    ''' <summary>
    ''' The CheckSum of a customer row as the screens build it from name, birth date and gender.
    ''' </summary>
    Public Shared Function FnCheckSum(ByVal drCus As DataRow) As String
        Return Left(drCus("MemLName"), 2) & Right(drCus("MemLName"), 2) & Replace(drCus("DOB"), "-", "") & Left(drCus("Gender"), 1)
    End Function

    ''' <summary>
    ''' A number or amount as stored (text); 0 when blank.
    ''' </summary>
    Protected Shared Function FnNum(ByVal objVal As Object) As Decimal
        Dim decVal As Decimal
        Decimal.TryParse(Convert.ToString(objVal), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, decVal)
        Return decVal
    End Function

    ''' <summary>
    ''' The rows ERRORNO, VALUE of a check: "0" with them as DataSet XML, "-1" when it found none.
    ''' </summary>
    Protected Function FnErrorRows(ByVal strUnqID As String, ByVal strSQL As String, ByVal ParamArray arrParam() As Object) As String()
        Dim arrRes() As String = FnFetch(strUnqID, strSQL, arrParam)
        arrRes(0) = If(arrRes(0) = "-1", "0", "-1")
        Return arrRes
    End Function

    ''' <summary>
    ''' strStatus with an ERRMSG holding message strMsgID ({0} filled with strParam).
    ''' </summary>
    Protected Function FnMsg(ByVal strStatus As String, ByVal strMsgID As String, ByVal strType As String, Optional ByVal strParam As String = "") As String()
        Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTdll.FNReadResource(strMsgID, "en-US", "MSG"))
        Return DAComCon.FuncResult(strStatus, objXMLMsg.FuncAppendMessage("", strMsgID, strType, strText))
    End Function

    Private Shared Sub FnSet(ByVal drRow As DataRow, ByVal strCol As String, ByVal objValue As Object)
        If Not drRow.Table.Columns.Contains(strCol) Then drRow.Table.Columns.Add(strCol, GetType(String))
        drRow(strCol) = objValue
    End Sub

    ''' <summary>
    ''' The tables of the screen XML, and its entity values as the one row of ENTITY.
    ''' </summary>
    Protected Function FnScreen(ByVal strXML As String, ByRef drEnt As DataRow) As DataSet
        Dim dsEnt As DataSet = Nothing, dsScr As DataSet = Nothing
        objXMLMsg.FuncGetXMLString(strXML, dsEnt, dsScr, "", ScrXmlSchema)
        drEnt = dsEnt.Tables(0).Rows(0)
        Return dsScr
    End Function

    Private Shared Function FnEnt(ByVal drEnt As DataRow, ByVal strName As String) As String
        For Each dcCol As DataColumn In drEnt.Table.Columns
            If String.Equals(dcCol.ColumnName, strName, StringComparison.OrdinalIgnoreCase) Then Return Convert.ToString(drEnt(dcCol))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The rows of a grid column of the screen (grid XML of ITEMDET rows); none when it is empty.
    ''' Rows marked deleted (GrdRecStatus "D") are left out.
    ''' </summary>
    Private Function FnGrid(ByVal dsScr As DataSet, ByVal strTable As String, ByVal strCol As String) As DataRow()
        If Not dsScr.Tables.Contains(strTable) OrElse Not dsScr.Tables(strTable).Columns.Contains(strCol) Then Return {}
        Dim dsGrd As DataSet = objTdll.FnXMLToDS(Convert.ToString(dsScr.Tables(strTable).Rows(0)(strCol)))
        If dsGrd.Tables.Count = 0 Then Return {}
        Dim dtGrd As DataTable = dsGrd.Tables(0)
        Return dtGrd.Select(If(dtGrd.Columns.Contains("GrdRecStatus"), "GrdRecStatus IS NULL OR GrdRecStatus <> 'D'", ""))
    End Function

    ''' <summary>
    ''' Writes a row of the customer into strTable with the customer's key and the master's state.
    ''' </summary>
    Private Sub FnInsChild(ByVal strUnqID As String, ByVal strTable As String, ByVal drRow As DataRow, ByVal drMst As DataRow)
        FnSet(drRow, "BrID", drMst("BrID"))
        FnSet(drRow, "CusID", drMst("CusID"))
        For Each strCol As String In StatusCols.Split(","c)
            strCol = strCol.Trim()
            FnSet(drRow, strCol, If(drMst.Table.Columns.Contains(strCol), drMst(strCol), DBNull.Value))
        Next
        objTxn.FuncInsertRow(strUnqID, strTable, drRow)
    End Sub

    ''' <summary>
    ''' Writes the customer of the screen tables: the master row, its share account (AcctID = CusID,
    ''' a number then taken in the branch's sequence that the share account screen numbers from, ASHR
    ''' for a product whose PrdShrtDesc begins with "A", else BSHR, unless that sequence has passed it),
    ''' the dependant and identity grids and one charge row for each id of ChargeID.
    ''' </summary>
    Protected Overridable Sub FnWriteCustomer(ByVal strUnqID As String, ByVal dsScr As DataSet, ByVal drMst As DataRow)
        objTxn.FuncInsertRow(strUnqID, MstTable, drMst)
        If dsScr.Tables.Contains("CUS_tShrAcctMst") Then
            Dim drAcct As DataRow = dsScr.Tables("CUS_tShrAcctMst").Rows(0)
            FnSet(drAcct, "AcctID", drMst("CusID"))
            FnInsChild(strUnqID, "CUS_tShrAcctMst", drAcct, drMst)
            Dim strPurpose As String = objTxn.FuncExecScalar(strUnqID, "SELECT COALESCE((SELECT " & ShrPurpose & " FROM SAM_tPrdMst WHERE PrdID = @Prd), 'BSHR')", "@Prd", drAcct("PrdID"))
            If objSeq.GetValueToTake(strUnqID, drAcct("AcctID"), strPurpose, drAcct("BrID")) = FnNum(drAcct("AcctID")) Then objSeq.TakeValue(strUnqID, drAcct("AcctID"), strPurpose, drAcct("BrID"))
        End If
        For Each drDep As DataRow In FnGrid(dsScr, "CUS_tGeneral", "Detail_GrdXml")
            FnInsChild(strUnqID, "CUS_tDependentDetl", drDep, drMst)
        Next
        For Each drId As DataRow In FnGrid(dsScr, "CUS_tMemTypes", "Description_GrdXml")
            FnInsChild(strUnqID, "CUS_tMemSubmittedId", drId, drMst)
        Next
        If dsScr.Tables.Contains("CUS_tAcctCharges") Then
            Dim dtChrg As New DataTable
            For Each strChrg As String In Convert.ToString(dsScr.Tables("CUS_tAcctCharges").Rows(0)("ChargeID")).Split("|"c)
                If strChrg.Trim() = "" Then Continue For
                Dim drChrg As DataRow = dtChrg.NewRow()
                FnSet(drChrg, "AcctID", drMst("CusID"))
                FnSet(drChrg, "ChargeID", strChrg.Trim())
                FnInsChild(strUnqID, "CUS_tAcctCharges", drChrg, drMst)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The stored master's Approve, CrtdBy and CrtdDt; Nothing when there is no such customer.
    ''' </summary>
    Protected Function FnStored(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As DataRow
        Dim dsMst As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT Approve, SendToEdit, CrtdBy, CrtdDt FROM " & MstTable & CusWhere, "@Br", strBrID, "@Cus", strCusID)
        Return If(dsMst.Tables(0).Rows.Count = 0, Nothing, dsMst.Tables(0).Rows(0))
    End Function

    ''' <summary>
    ''' Removes the customer from the master and its other tables (the _H history stays).
    ''' </summary>
    Protected Overridable Function FnRemoveCustomer(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As Integer
        For Each strTable As String In ChildTables
            objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & strTable & CusWhere, "@Br", strBrID, "@Cus", strCusID)
        Next
        Return objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & MstTable & CusWhere, "@Br", strBrID, "@Cus", strCusID)
    End Function

    ''' <summary>
    ''' Copies the customer as it is stored into the _H tables under a new HistID.
    ''' </summary>
    Protected Sub FnKeepHistory(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String)
        Dim lngHist As Long = CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COALESCE(MAX(HistID), 0) + 1 FROM " & MstTable & "_H"))
        For Each strTable As String In ChildTables.Prepend(MstTable)
            objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & strTable & "_H SELECT @H, * FROM " & strTable & CusWhere, "@H", lngHist, "@Br", strBrID, "@Cus", strCusID)
        Next
    End Sub

    ''' <summary>
    ''' Stores the customer of the screen XML (strOprtn NC or GC): master, share account, dependants,
    ''' submitted identities and charges, approved when strApprove is "Y", else waiting ("N"); "0"
    ''' with V023 when the customer id is taken. For MC (a change that waits in the approval queue)
    ''' it marks the stored customer SendToEdit "Y" with LstModBy/LstModDt; "0" when there is none.
    ''' </summary>
    Public Overridable Function FuncCus_sInsCusMst(ByVal strUnqID As String, ByVal strXML As String, ByVal strApprove As String, ByVal AllowOverride As Object, ByVal strOprtn As String) As String()
        Dim drEnt As DataRow = Nothing
        Dim dsScr As DataSet = FnScreen(strXML, drEnt)
        Dim drMst As DataRow = dsScr.Tables(MstTable).Rows(0)
        Dim drStored As DataRow = FnStored(strUnqID, drMst("BrID"), drMst("CusID"))
        If strOprtn = "MC" Then
            If drStored Is Nothing Then Return DAComCon.FuncResult("0")
            objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & MstTable & " SET SendToEdit = 'Y', LstModBy = @By, LstModDt = @Dt" & CusWhere,
                                    "@By", FnEnt(drEnt, "evUsrId"), "@Dt", FnEnt(drEnt, "evDateTime"), "@Br", drMst("BrID"), "@Cus", drMst("CusID"))
            Return DAComCon.FuncResult("-1")
        End If
        If drStored IsNot Nothing Then Return FnMsg("0", "V023", "VALIDATION", "Customer " & drMst("CusID"))
        FnSet(drMst, "Approve", If(strApprove = "Y", "Y", "N"))
        FnSet(drMst, "SendToEdit", If(strApprove = "Y", "N", "Y"))
        FnWriteCustomer(strUnqID, dsScr, drMst)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Acts on the stored customer of the screen XML as the two flags say: ("Y", "N") a change
    ''' written at once and ("N", "Y") an approval both replace the customer with the screen's values,
    ''' approved, with the CheckSum of its name, birth date and gender (as the screens build it), the
    ''' approved version they replace going to the history (an approval stamps
    ''' LstApprvdBy/LstApprvdDt with the approver); ("R", "N") a rejection removes a customer that was
    ''' never approved, or ends the waiting change of an approved one (its addresses come back as
    ''' approved). "0" when there is no such customer.
    ''' </summary>
    Public Overridable Function FuncCUS_sUPDCusMst(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As Object, ByVal strFlag1 As String, ByVal strFlag2 As String, ByVal strOprtn As String, Optional ByVal strCaption As String = "") As String()
        Dim drEnt As DataRow = Nothing
        Dim dsScr As DataSet = FnScreen(strXML, drEnt)
        Dim drMst As DataRow = dsScr.Tables(MstTable).Rows(0)
        Dim strBrID As String = drMst("BrID"), strCusID As String = drMst("CusID")
        Dim drStored As DataRow = FnStored(strUnqID, strBrID, strCusID)
        If drStored Is Nothing Then Return DAComCon.FuncResult("0")
        If strFlag1 = "R" Then
            If drStored("Approve") = "Y" Then
                objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & MstTable & " SET SendToEdit = 'N'" & CusWhere, "@Br", strBrID, "@Cus", strCusID)
            Else
                FnRemoveCustomer(strUnqID, strBrID, strCusID)
            End If
            objAdd.FuncSetToDB(strUnqID, "<NewDataSet><ITEMDET PURPOSE=""CUS"" ID=""" & Security.SecurityElement.Escape(strCusID) & """ /></NewDataSet>", "N", "R")
            Return DAComCon.FuncResult("-1")
        End If
        If drStored("Approve") = "Y" Then FnKeepHistory(strUnqID, strBrID, strCusID)
        FnRemoveCustomer(strUnqID, strBrID, strCusID)
        FnSet(drMst, "Approve", "Y")
        FnSet(drMst, "Reject", "N")
        FnSet(drMst, "SendToEdit", "N")
        FnSet(drMst, "CheckSum", FnCheckSum(drMst))
        FnSet(drMst, "CrtdBy", drStored("CrtdBy"))
        FnSet(drMst, "CrtdDt", drStored("CrtdDt"))
        If strFlag2 = "Y" Then
            FnSet(drMst, "LstApprvdBy", FnEnt(drEnt, "evUsrId"))
            FnSet(drMst, "LstApprvdDt", FnEnt(drEnt, "evDateTime"))
        End If
        FnWriteCustomer(strUnqID, dsScr, drMst)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' The customer's tables as the screen holds them: CUS_tCusMst first, CUS_tShrAcctMst,
    ''' CUS_tDependentDetl and CUS_tMemSubmittedId (their rows GrdRecStatus "U", stored),
    ''' CUS_tAcctCharges (ChargeID "C1|C2") and TBLCONTROL (Constype of the constitution, Autonum =
    ''' CusID, ShrType of the share product), read from the tables named with strSuffix ("" or "_H")
    ''' where strWhere holds (parameters @Br, @Cus, @H). Nothing when the master has no such row.
    ''' </summary>
    Protected Function FnSelCustomer(ByVal strUnqID As String, ByVal strSuffix As String, ByVal strWhere As String, ByVal ParamArray arrParam() As Object) As DataSet
        Dim dsOut As New DataSet
        Dim arrSel() As String = {
            MstTable, "SELECT * FROM " & MstTable & strSuffix & strWhere,
            "CUS_tShrAcctMst", "SELECT * FROM CUS_tShrAcctMst" & strSuffix & strWhere,
            "CUS_tDependentDetl", "SELECT *, 'U' AS GrdRecStatus FROM CUS_tDependentDetl" & strSuffix & strWhere,
            "CUS_tMemSubmittedId", "SELECT *, 'U' AS GrdRecStatus FROM CUS_tMemSubmittedId" & strSuffix & strWhere,
            "CUS_tAcctCharges", "SELECT BrID, AcctID, group_concat(ChargeID, '|') AS ChargeID FROM CUS_tAcctCharges" & strSuffix & strWhere & " GROUP BY BrID, AcctID",
            "TBLCONTROL", "SELECT COALESCE(c.ConstType, '') AS Constype, m.CusID AS Autonum, COALESCE(p.PrdShrtDesc, '') AS ShrType FROM (SELECT * FROM " & MstTable & strSuffix & strWhere & ") m" &
                " LEFT JOIN CUS_tConstitution c ON c.CONSTCODE = m.ConstCode LEFT JOIN CUS_tShrAcctMst" & strSuffix & " a ON a.BrID = m.BrID AND a.AcctID = m.CusID" &
                If(strSuffix = "", "", " AND a.HistID = m.HistID") & " LEFT JOIN SAM_tPrdMst p ON p.PrdID = a.PrdID"}
        For i As Integer = 0 To arrSel.Length - 1 Step 2
            Dim dtSel As DataTable = objTxn.FuncGetDataSet(strUnqID, arrSel(i + 1), arrParam).Tables(0)
            If i = 0 AndAlso dtSel.Rows.Count = 0 Then Return Nothing
            dtSel.DataSet.Tables.Remove(dtSel)
            dtSel.TableName = arrSel(i)
            dsOut.Tables.Add(dtSel)
        Next
        Return dsOut
    End Function

    ''' <summary>
    ''' DataSet XML of the approved customer (FnSelCustomer's tables); "" when there is none.
    ''' </summary>
    Public Overridable Function FuncCUS_sSelCusDetl(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
        Dim dsCus As DataSet = FnSelCustomer(strUnqID, "", CusWhere & " AND Approve = 'Y'", "@Br", strBrID, "@Cus", strCusID)
        Return If(dsCus Is Nothing, "", objTdll.FnDSToXML(dsCus))
    End Function

    ''' <summary>
    ''' The approved version HistID = strPKID as FnSelCustomer's tables; a DataSet whose first table
    ''' is not CUS_tCusMst when there is none.
    ''' </summary>
    Public Overridable Function FuncSAM_sSelCust_H(ByVal strUnqID As String, ByVal strPKID As String) As DataSet
        Dim dsCus As DataSet = FnSelCustomer(strUnqID, "_H", " WHERE HistID = @H", "@H", strPKID)
        If dsCus Is Nothing Then dsCus = New DataSet : dsCus.Tables.Add("Table")
        Return dsCus
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy, LstModDt and the share account's AcctStat; "0" when there is
    ''' no such customer.
    ''' </summary>
    Public Overridable Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Return FnFetch(strUnqID, "SELECT m.SendToEdit, m.LstModBy, m.LstModDt, COALESCE(a.AcctStat, '') AS AcctStat FROM " & MstTable & " m LEFT JOIN CUS_tShrAcctMst a ON a.BrID = m.BrID AND a.AcctID = m.CusID" &
                       " WHERE m.BrID = @Br AND m.CusID = @Cus", "@Br", strBrID, "@Cus", strCusID)
    End Function

    ''' <summary>
    ''' The branch's name (BrName) and the customer's (CustomerName, "" for an unknown customer); "0"
    ''' for an unknown branch.
    ''' </summary>
    Public Overridable Function FnGetDescFld(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Return FnFetch(strUnqID, "SELECT b.BrName, COALESCE(c.MemLName, '') AS CustomerName FROM SAM_tBrMst b LEFT JOIN " & MstTable & " c ON c.BrID = b.BrID AND c.CusID = @Cus WHERE b.BrID = @Br", "@Br", strBrID, "@Cus", strCusID)
    End Function

    ''' <summary>
    ''' The branch's name (BrName); "0" for an unknown branch.
    ''' </summary>
    Public Overridable Function FnGetDescFldBr(ByVal strUnqID As String, ByVal strBrID As String) As String()
        Return FnFetch(strUnqID, "SELECT BrName FROM SAM_tBrMst WHERE BrID = @Br", "@Br", strBrID)
    End Function

    ''' <summary>
    ''' DataSet XML of constitution strCode (CONSTCODE, CONSTNAME, ConstType) when it is approved;
    ''' "" when not.
    ''' </summary>
    Public Overridable Function FuncCUS_sSelConstitution(ByVal strUnqID As String, ByVal strCode As String) As String
        Return objCom.FuncIsValidConstitution(strUnqID, strCode)(1)
    End Function

    ''' <summary>
    ''' DataSet XML of the first approved constitution of type "Individual" (by SeqOrder): CONSTCODE,
    ''' CONSTNAME, ConstType; "" when there is none.
    ''' </summary>
    Public Overridable Function Fn_CUS_sConstIndividual(ByVal strUnqID As String) As String
        Return FnFetch(strUnqID, "SELECT CONSTCODE, CONSTNAME, ConstType FROM CUS_tConstitution WHERE ConstType = 'Individual' AND Approve IN ('Y', 'M') ORDER BY CAST(SeqOrder AS INTEGER) LIMIT 1")(1)
    End Function

    ''' <summary>
    ''' The checks before an account of the customer is approved, as rows ERRORNO (message code),
    ''' VALUE (its parameter): the account's product strPrdID must be an approved product (V002). "-1"
    ''' when nothing stands in the way (or no product is given), else "0" with the rows.
    ''' </summary>
    Public Overridable Function FnCusChkBOChildApproval(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strDate As String) As String()
        Return FnErrorRows(strUnqID, "SELECT 'V002' AS ERRORNO, 'Product ' || @Prd AS VALUE WHERE @Prd <> '' AND NOT EXISTS (SELECT 1 FROM SAM_tPrdMst WHERE PrdID = @Prd AND Approve = 'Y')",
                           "@Prd", If(strPrdID, ""))
    End Function

    ''' <summary>
    ''' For an approval that waits for its child records: "-1" when the customer of the screen XML
    ''' is stored, else "0" with E014.
    ''' </summary>
    Public Overridable Function FnCheckChildApprvl(ByVal strUnqID As String, ByVal strXML As String, ByVal AllowOverride As Object, ByVal strCaption As String) As String()
        Dim drEnt As DataRow = Nothing
        Dim drMst As DataRow = FnScreen(strXML, drEnt).Tables(MstTable).Rows(0)
        If FnStored(strUnqID, drMst("BrID"), drMst("CusID")) Is Nothing Then Return FnMsg("0", "E014", "ERROR")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" when the customer is approved, "0" when not (or there is none).
    ''' </summary>
    Public Overridable Function FnCusMstAppChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
        Dim drStored As DataRow = FnStored(strUnqID, strBrID, strCusID)
        Return If(drStored IsNot Nothing AndAlso drStored("Approve") = "Y", "-1", "0")
    End Function

    ''' <summary>
    ''' The records that keep the customer from being deleted, as rows ERRORNO (V351), VALUE: the
    ''' directors linked to the customer's account and the directorships the customer holds. "-1"
    ''' when there are none, else "0" with the rows.
    ''' </summary>
    Public Overridable Function FnCusChkChildexist(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String()
        Return FnErrorRows(strUnqID, "SELECT 'V351' AS ERRORNO, n || ' ' || what AS VALUE FROM (" &
                           "SELECT COUNT(*) AS n, 'director(s) linked to the account' AS what FROM SAM_tCustDirectorAcctLink" & CusWhere &
                           " UNION ALL SELECT COUNT(*), 'directorship(s) held' FROM SAM_tDirectorDetl WHERE DirCustID = @Cus) WHERE n > 0", "@Br", strBrID, "@Cus", strCusID)
    End Function

    ''' <summary>
    ''' Deletes the customer with its share account, dependants, identities, charges and addresses:
    ''' "-1", or "0" with P019 when there is no such customer.
    ''' </summary>
    Public Overridable Function FnDelCusMst(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strLang As String) As String()
        If FnRemoveCustomer(strUnqID, strBrID, strCusID) = 0 Then Return FnMsg("0", "P019", "VALIDATION")
        objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM SAM_tAddDetl WHERE PURPOSE = 'CUS' AND ID = @Cus", "@Cus", strCusID)
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" with the product row (PrdID, PrdShrtDesc, PrdName, HasRepatriate) when strPrdID is an
    ''' approved product, else "0".
    ''' </summary>
    Public Overridable Function FuncIsValidProduct(ByVal strUnqID As String, ByVal strPrdID As String) As String()
        Return FnFetch(strUnqID, "SELECT PrdID, PrdShrtDesc, PrdName, HasRepatriate FROM SAM_tPrdMst WHERE PrdID = @Prd AND Approve = 'Y'", "@Prd", strPrdID)
    End Function

    ''' <summary>
    ''' DataSet XML of the share product's HasRepatriate and PrdShrtDesc (the share type); "" when
    ''' there is no such product.
    ''' </summary>
    Public Overridable Function FuncCUS_sSelShrMemType(ByVal strUnqID As String, ByVal strPrdID As String) As String
        Return FnFetch(strUnqID, "SELECT HasRepatriate, PrdShrtDesc FROM SAM_tPrdMst WHERE PrdID = @Prd", "@Prd", strPrdID)(1)
    End Function

    ''' <summary>
    ''' "-1" with the charges (ChargeID) product strPrdID takes, "0" when it takes none.
    ''' </summary>
    Public Overridable Function FnFetchChrgeID(ByVal strUnqID As String, ByVal strPrdID As String) As String()
        Return FnFetch(strUnqID, "SELECT ChargeID FROM SAM_tPrdCharges WHERE PrdID = @Prd ORDER BY ChargeID", "@Prd", strPrdID)
    End Function
End Class
End Namespace
