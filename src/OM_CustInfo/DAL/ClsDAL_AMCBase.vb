Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' What the DAL classes of the three AMC screens (contract, renewal, service) share: the records of
''' an asset account (BrID, PrdID, AcctID; the AccountID of its purchase in FAM_tMasterCreation) in
''' the class's table, taken from the screen's TBLCONTROL row with its columns renamed as the table
''' names them. Approve is "N" while a record waits for approval and "Y" once approved; an account
''' has one record waiting at a time. Each class gives its table, its data columns, the screen's
''' column renames and whether an account has one record only.
''' </summary>
Public MustInherit Class ClsDAL_AMCBase
    Protected ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Protected Const KeyWhere As String = " WHERE BrID = @Br AND PrdID = @Prd AND AcctID = @Acct"
    ''' <summary>
    ''' The columns of a contract, which the contract and renewal screens keep, and the contract
    ''' screens' names for the two that the table names otherwise.
    ''' </summary>
    Protected Const ContractCols As String = "AssetDesc, Qty, PriceForQty, TotalPrice, VendorID, AMCPeriod, AMCStartDt, AMCEndDt, ContractDt, Comprehensive, PartsIncludesInAMC, AMCAmount, Remarks"
    Protected Shared ReadOnly ContractMap(,) As String = {{"PricePerQty", "PriceForQty"}, {"PartsAMC", "PartsIncludesInAMC"}}
    Private ReadOnly TableName As String
    Private ReadOnly DataCols() As String
    Private ReadOnly arrColMap(,) As String
    Private ReadOnly OnePerAccount As Boolean

    ''' <summary>
    ''' Records in strTable with the data columns strDataCols (comma separated); arrMap pairs a
    ''' screen column with the table's name for it; blnOnePerAccount: an account has one record only.
    ''' </summary>
    Protected Sub New(ByVal strTable As String, ByVal strDataCols As String, ByVal arrMap(,) As String, ByVal blnOnePerAccount As Boolean)
        TableName = strTable
        DataCols = strDataCols.Split(","c).Select(Function(c) c.Trim()).ToArray()
        arrColMap = arrMap
        OnePerAccount = blnOnePerAccount
    End Sub

    ''' <summary>
    ''' The screen's XML schema, as the screens set it before an approval; the records are read from
    ''' the request by element name and need none.
    ''' </summary>
    Public Property ScrXmlSchema As String

    ''' <summary>
    ''' The key parameters of an account, then arrMore.
    ''' </summary>
    Protected Shared Function FnKey(ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal ParamArray arrMore() As Object) As Object()
        Return New Object() {"@Br", strBrID, "@Prd", strPrdID, "@Acct", strAcctID}.Concat(arrMore).ToArray()
    End Function

    ''' <summary>
    ''' The TBLCONTROL row of the screen XML, its columns named as the table names them.
    ''' </summary>
    Private Function FnRow(ByVal strXml As String) As DataRow
        Dim dtRow As DataTable = objTdll.FnXMLTableToDS(strXml, "TBLCONTROL").Tables(0)
        For i As Integer = 0 To arrColMap.GetUpperBound(0)
            If dtRow.Columns.Contains(arrColMap(i, 0)) Then dtRow.Columns(arrColMap(i, 0)).ColumnName = arrColMap(i, 1)
        Next
        Return dtRow.Rows(0)
    End Function

    Private Shared Sub FnSet(ByVal drRow As DataRow, ByVal strCol As String, ByVal strValue As String)
        If Not drRow.Table.Columns.Contains(strCol) Then drRow.Table.Columns.Add(strCol, GetType(String))
        drRow(strCol) = strValue
    End Sub

    ''' <summary>
    ''' strStatus with an ERRMSG holding message strMsgID, its {0} filled with strParam.
    ''' </summary>
    Private Function FnMsg(ByVal strStatus As String, ByVal strMsgID As String, ByVal strLang As String, ByVal strParam As String) As String()
        Dim strText As String = WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage.FnAssgnMsgParam(strParam, objTdll.FNReadResource(strMsgID, strLang, "MSG"))
        Return DAComCon.FuncResult(strStatus, objXMLMsg.FuncAppendMessage("", strMsgID, If(strStatus = "-1", "PROCESS", "VALIDATION"), strText))
    End Function

    ''' <summary>
    ''' The rowid of the account's record that waits for approval, Nothing when none waits.
    ''' </summary>
    Private Function FnWaiting(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Object
        Return objTxn.FuncExecScalar(strUnqID, "SELECT rowid FROM " & TableName & KeyWhere & " AND Approve = 'N'", FnKey(strBrID, strPrdID, strAcctID))
    End Function

    ''' <summary>
    ''' Drops the account's record that waits for approval; the number of records dropped.
    ''' </summary>
    Private Function FnDropWaiting(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Integer
        Return objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & KeyWhere & " AND Approve = 'N'", FnKey(strBrID, strPrdID, strAcctID))
    End Function

    ''' <summary>
    ''' True when the account has a record that keeps a new one out: one waiting for approval, or
    ''' any where an account has one record only.
    ''' </summary>
    Private Function FnBlocked(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As Boolean
        Return CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & KeyWhere & If(OnePerAccount, "", " AND Approve = 'N'"),
                                          FnKey(strBrID, strPrdID, strAcctID))) > 0
    End Function

    ''' <summary>
    ''' What a new record of the account needs and lacks, named for message V025; "" when nothing.
    ''' </summary>
    Protected Overridable Function FnMissing(ByVal strUnqID As String, ByVal drRow As DataRow) As String
        Return ""
    End Function

    ''' <summary>
    ''' What approving the record rowid = lngRow does besides marking it approved; False when that
    ''' fails.
    ''' </summary>
    Protected Overridable Function FnApplied(ByVal strUnqID As String, ByVal lngRow As Long) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' For a new record of the account (evOprtnTag N): "-1" with DataSet XML of two tables. The
    ''' first has one row whose AssetDesc is "Y" when the account already has a record that keeps a
    ''' new one out, else "N"; the second, "Table", has the approved purchase's AssetDesc, Qty,
    ''' PriceForQty and TotalPrice and the approved contract's AMCEndDt (blank where there is none).
    ''' </summary>
    Public Function FuncFAM_sSelRenewalDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
        Dim dsOut As New DataSet
        dsOut.Tables.Add("Exists").Columns.Add("AssetDesc", GetType(String))
        dsOut.Tables(0).Rows.Add(If(FnBlocked(strUnqID, strBrID, strPrdID, strAcctID), "Y", "N"))
        Dim dtAsset As DataTable = objTxn.FuncGetDataSet(strUnqID, "SELECT p.AssetDesc, p.Qty, p.PriceForQty, p.TotalPrice, m.AMCEndDt" &
            " FROM (SELECT @Br AS BrID, @Prd AS PrdID, @Acct AS AcctID) k" &
            " LEFT JOIN FAM_tMasterCreation p ON p.BrID = k.BrID AND p.PrdID = k.PrdID AND p.AccountID = k.AcctID AND p.Approve IN ('Y', 'M')" &
            " LEFT JOIN FAM_tAMCMaster m ON m.BrID = k.BrID AND m.PrdID = k.PrdID AND m.AcctID = k.AcctID AND m.Approve = 'Y'",
            FnKey(strBrID, strPrdID, strAcctID)).Tables(0)
        dtAsset.DataSet.Tables.Remove(dtAsset)
        dsOut.Tables.Add(dtAsset)
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsOut))
    End Function

    ''' <summary>
    ''' Stores the screen's record (raw screen XML strXml) as waiting for approval, made by the
    ''' entity's evUsrId at evDateTime: "-1" with P006 as ERRMSG; "0" with V023 when the account
    ''' already has a record that keeps a new one out, with V025 when it lacks what the record needs.
    ''' </summary>
    Public Function FuncFAM_sDepreCreation1(ByVal strUnqID As String, ByVal strXml As String, ByVal AllowOverride As Boolean, ByVal strLang As String,
                                            ByVal strArg5 As String, ByVal strArg6 As String, ByVal strOprtn As String) As String()
        Dim drRow As DataRow = FnRow(strXml)
        If FnBlocked(strUnqID, drRow("BrID"), drRow("PrdID"), drRow("AcctID")) Then Return FnMsg("0", "V023", strLang, "The record of account " & drRow("AcctID"))
        Dim strMissing As String = FnMissing(strUnqID, drRow)
        If strMissing <> "" Then Return FnMsg("0", "V025", strLang, strMissing)
        Dim drEnt As DataRow = objTdll.FnXMLTableToDS(strXml, "ENTITY").Tables(0).Rows(0)
        FnSet(drRow, "Approve", "N")
        FnSet(drRow, "CrtdBy", drEnt("evUsrId"))
        FnSet(drRow, "CrtdDt", drEnt("evDateTime"))
        objTxn.FuncInsertRow(strUnqID, TableName, drRow)
        Return FnMsg("-1", "P006", strLang, "")
    End Function

    ''' <summary>
    ''' Writes the values of the screen's DataSet XML strXml to the account's record that waits for
    ''' approval, changed by strUsrID at strDtTime: "-1", or "0" when no record of it waits.
    ''' </summary>
    Public Function FuncHO_sMasterModification(ByVal strUnqID As String, ByVal strUsrID As String, ByVal strDtTime As String, ByVal strXml As String,
                                               ByVal strErrMsg As String, ByVal strSchema As String) As String()
        Dim drRow As DataRow = FnRow(strXml)
        FnSet(drRow, "Approve", "N")
        FnSet(drRow, "LstModBy", strUsrID)
        FnSet(drRow, "LstModDt", strDtTime)
        Return DAComCon.FuncResult(If(objTxn.FuncUpdateRow(strUnqID, TableName, drRow, "BrID, PrdID, AcctID, Approve") > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Rejects the account's record that waits for approval, which is dropped: "-1", or "0" when
    ''' none waits.
    ''' </summary>
    Public Function FuncFAM_sPurchaseAPP1(ByVal strUnqID As String, ByVal strXml As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                          ByVal AllowOverride As Boolean, ByVal strArg7 As String, ByVal strArg8 As String, ByVal strOprtn As String,
                                          Optional ByVal strArg10 As String = "") As String()
        Return DAComCon.FuncResult(If(FnDropWaiting(strUnqID, strBrID, strPrdID, strAcctID) > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Approves the account's record that waits for approval: its Approve becomes strAuthStat, the
    ''' approver the entity's evUsrId at evDateTime of strXml, and the class applies it. "-1", or "0"
    ''' when none waits or it could not be applied. strPymtStat is passed by the screens and not kept.
    ''' </summary>
    Public Function FuncFAM_sINSDepreCreation(ByVal strUnqID As String, ByVal strXml As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String,
                                              ByVal AllowOverride As Boolean, ByVal strPymtStat As String, ByVal strAuthStat As String, ByVal strOprtn As String,
                                              Optional ByVal strArg10 As String = "") As String()
        Dim objRow As Object = FnWaiting(strUnqID, strBrID, strPrdID, strAcctID)
        If objRow Is Nothing Then Return DAComCon.FuncResult("0")
        Dim drEnt As DataRow = objTdll.FnXMLTableToDS(strXml, "ENTITY").Tables(0).Rows(0)
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE " & TableName & " SET Approve = @Auth, LstApprvdBy = @By, LstApprvdDt = @Dt WHERE rowid = @Row",
                                "@Auth", strAuthStat, "@By", drEnt("evUsrId"), "@Dt", drEnt("evDateTime"), "@Row", objRow)
        Return DAComCon.FuncResult(If(FnApplied(strUnqID, CLng(objRow)), "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML of one row: the account's record (the one waiting for approval when
    ''' strFirst is "N", the approved one when "Y", else the other; the latest first) with its data
    ''' columns, Approve and AcctStat (Approve, or "L" when the account has no record); blanks and
    ''' AcctStat "L" when it has none.
    ''' </summary>
    Private Function FnSelect(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal strFirst As String) As String()
        Dim dsSel As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT " & String.Join(", ", DataCols.Select(Function(c) "t." & c)) & ", t.Approve, COALESCE(t.Approve, 'L') AS AcctStat" &
            " FROM (SELECT @Br AS BrID, @Prd AS PrdID, @Acct AS AcctID) k LEFT JOIN " & TableName & " t ON t.BrID = k.BrID AND t.PrdID = k.PrdID AND t.AcctID = k.AcctID" &
            " ORDER BY t.Approve = @First DESC, t.rowid DESC LIMIT 1", FnKey(strBrID, strPrdID, strAcctID, "@First", strFirst))
        Return DAComCon.FuncResult("-1", objTdll.FnDSToXML(dsSel))
    End Function

    ''' <summary>
    ''' The account's record to change (FnSelect, the waiting one first): AcctStat "N" waiting, "Y"
    ''' approved, "L" when the account has none.
    ''' </summary>
    Public Function FuncHO_sSelLoan(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
        Return FnSelect(strUnqID, strBrID, strPrdID, strAcctID, "N")
    End Function

    ''' <summary>
    ''' The account's record to view (FnSelect, the approved one first): Approve "N" while it waits
    ''' for approval.
    ''' </summary>
    Public Function FuncHO_sSelLoanView(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
        Return FnSelect(strUnqID, strBrID, strPrdID, strAcctID, "Y")
    End Function

    ''' <summary>
    ''' The account's record to delete, as FuncHO_sSelLoan: Approve "Y" when it is approved.
    ''' </summary>
    Public Function FuncFAM_sSELPurchase1(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String, ByVal AllowOverride As Boolean) As String()
        Return FnSelect(strUnqID, strBrID, strPrdID, strAcctID, "N")
    End Function

    ''' <summary>
    ''' Deletes the account's record that waits for approval. Its callers read "-1" as failure: it
    ''' answers "1" when the record was deleted, "-1" when none waits.
    ''' </summary>
    Public Function FnDeleteVendor(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strAcctID As String) As String()
        Return DAComCon.FuncResult(If(FnDropWaiting(strUnqID, strBrID, strPrdID, strAcctID) > 0, "1", "-1"))
    End Function
End Class
End Namespace
