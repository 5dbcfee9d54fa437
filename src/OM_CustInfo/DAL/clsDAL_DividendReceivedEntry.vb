Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' Dividends received on a mutual-fund holding: INV_TDivReceivables keeps one entry per fund
''' (FundCode, FundName) with the holding's buying date, quantity, NAV, amount, purchase (BuyID),
''' remaining units and the dividend. Approve holds its state: "N" saved or changed and waiting
''' for approval, "Y" approved. The fund's purchases, which a new entry starts from, are in
''' INV_TPurchase.
''' </summary>
Public Class clsDAL_DividendReceivedEntry
    Inherits clsDAL_InvestBase
    Private Const KeyWhere As String = " WHERE FundCode = @Code AND FundName = @Name"
    Private Const EntryCols As String = "BuyingDate, TotalQuantity, NAVPerUnit, TotalAmount, BuyID, RemainingUnits, DividendAmount, TotalDividend"

    ''' <summary>
    ''' The ten fields of an entry, as its columns and parameters.
    ''' </summary>
    Private Function FnEntryParams(ByVal strFundCode As String, ByVal strFundName As String, ByVal strBuyingDate As String, ByVal strTotalQty As String, ByVal strNAV As String,
                                   ByVal strTotalAmount As String, ByVal strBuyID As String, ByVal strRemainigUnits As String, ByVal strDividendAmount As String,
                                   ByVal strTotalDividend As String, ByVal ParamArray arrMore() As Object) As Object()
        Return New Object() {"@Code", strFundCode, "@Name", strFundName, "@BuyingDate", strBuyingDate, "@TotalQuantity", strTotalQty, "@NAVPerUnit", strNAV,
                             "@TotalAmount", strTotalAmount, "@BuyID", strBuyID, "@RemainingUnits", strRemainigUnits, "@DividendAmount", strDividendAmount,
                             "@TotalDividend", strTotalDividend}.Concat(arrMore).ToArray()
    End Function

    ''' <summary>
    ''' Stores a new entry, waiting for approval: "-1" with P006; "0" with V023 when the fund has an
    ''' entry already.
    ''' </summary>
    Public Function FuncINV_sDividendEntry(ByVal strUnqID As String, ByVal strXML As String, ByVal strFundCode As String, ByVal strFundName As String, ByVal strBuyingDate As String,
                                           ByVal strTotalQty As String, ByVal strNAV As String, ByVal strTotalAmount As String, ByVal strBuyID As String, ByVal strRemainigUnits As String,
                                           ByVal strDividendAmount As String, ByVal strTotalDividend As String, ByVal strAllowOverride As String, ByVal strLang As String,
                                           ByVal strScrCd As String, ByVal strUserID As String, ByVal strUniqueID As String, ByVal strOprtn As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM INV_TDivReceivables" & KeyWhere, "@Code", strFundCode, "@Name", strFundName)) > 0 Then
            Return FnMsg("0", "V023", "VALIDATION", "FundCode")
        End If
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO INV_TDivReceivables (FundCode, FundName, " & EntryCols & ", Approve, CrtdBy, CrtdDt) VALUES (@Code, @Name, @" &
                                EntryCols.Replace(", ", ", @") & ", 'N', @By, @Dt)",
                                FnEntryParams(strFundCode, strFundName, strBuyingDate, strTotalQty, strNAV, strTotalAmount, strBuyID, strRemainigUnits, strDividendAmount, strTotalDividend,
                                              "@By", FnXMLRow(strXML, "ENTITY")("evUsrId"), "@Dt", FnXMLRow(strXML, "ENTITY")("evDateTime")))
        Return FnMsg("-1", "P006", "PROCESS")
    End Function

    ''' <summary>
    ''' Writes a change to the fund's entry, which then waits for approval again: "-1", or "0" when
    ''' the fund has no entry.
    ''' </summary>
    Public Function FuncINV_sDividendEntryMOD(ByVal strUnqID As String, ByVal strFundCode As String, ByVal strFundName As String, ByVal strBuyingDate As String,
                                              ByVal strTotalQty As String, ByVal strNAV As String, ByVal strTotalAmount As String, ByVal strBuyID As String, ByVal strRemainigUnits As String,
                                              ByVal strDividendAmount As String, ByVal strTotalDividend As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE INV_TDivReceivables SET " & String.Join(", ", EntryCols.Split(","c).Select(Function(c) c.Trim() & " = @" & c.Trim())) &
                                                         ", Approve = 'N', SendToEdit = 'Y', LstModBy = @By, LstModDt = @Dt" & KeyWhere,
                                                         FnEntryParams(strFundCode, strFundName, strBuyingDate, strTotalQty, strNAV, strTotalAmount, strBuyID, strRemainigUnits, strDividendAmount, strTotalDividend,
                                                                       "@By", drEnt("evUsrId"), "@Dt", drEnt("evDateTime")))
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The approval of the entry of the screen's fund (the request's first table): it is marked
    ''' approved. "-1", or "0" when the fund has no entry waiting.
    ''' </summary>
    Public Function FuncFAM_sINSMasterCreation(ByVal strUnqID As String, ByVal strXML As String, ByVal strRefKeyID As String, ByVal strRefKeyVal As String, ByVal strRefName As String,
                                               ByVal strAllowOverride As String, ByVal strNxtLvlRj As String, ByVal strFinalApproved As String, ByVal strOprtn As String, ByVal strExtra As String) As String()
        Dim drEnt As DataRow = FnXMLRow(strXML, "ENTITY")
        Dim drFund As DataRow = FnXMLRow(strXML, "INV_TDivReceivables")
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "UPDATE INV_TDivReceivables SET Approve = @Apr, SendToEdit = 'N', LstApprvdBy = @By, LstApprvdDt = @Dt" & KeyWhere & " AND Approve = 'N'",
                                                         "@Apr", strFinalApproved, "@By", drEnt("evUsrId"), "@Dt", drEnt("evDateTime"), "@Code", drFund("FundCode"), "@Name", drFund("FundName"))
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' The fund's entry, whatever its state (BuyingDate, TotalQuantity, NAVPerUnit, TotalAmount,
    ''' BuyID, RemainingUnits, DividendAmount, TotalDividend, Approve): always one row, empty
    ''' values and "0" when the fund has none.
    ''' </summary>
    Public Function FuncINV_sDividendEntrySEL(ByVal strUnqID As String, ByVal strFundCode As String, ByVal strFundName As String, ByVal strAllowOverride As String) As String()
        Dim strCols As String = String.Join(", ", (EntryCols & ", Approve").Split(","c).Select(Function(c) "COALESCE(d." & c.Trim() & ", '') AS " & c.Trim()))
        Return FnOneRow(strUnqID, "SELECT d.FundCode IS NOT NULL AS Found, " & strCols & " FROM (SELECT 1) LEFT JOIN INV_TDivReceivables d ON d.FundCode = @Code AND d.FundName = @Name",
                                          "@Code", strFundCode, "@Name", strFundName)
    End Function

    ''' <summary>
    ''' The fund's latest purchase, which a new entry starts from (BuyDate, Quantity, NAVOrNFOPrice,
    ''' TotalValue): always one row, empty values and "0" when the fund has none.
    ''' </summary>
    Public Function FuncINV_sDividendEntryNew(ByVal strUnqID As String, ByVal strFundCode As String, ByVal strFundName As String, ByVal strAllowOverride As String) As String()
        Return FnOneRow(strUnqID, "SELECT p.BuyID IS NOT NULL AS Found, COALESCE(p.BuyID, '') AS BuyID, COALESCE(p.BuyDate, '') AS BuyDate, COALESCE(p.Quantity, '') AS Quantity, " &
                                          "COALESCE(p.NAVOrNFOPrice, '') AS NAVOrNFOPrice, COALESCE(p.TotalValue, '') AS TotalValue FROM (SELECT 1) LEFT JOIN " &
                                          "(SELECT * FROM INV_TPurchase WHERE FundCode = @Code AND FundName = @Name ORDER BY BuyDate DESC, BuyID DESC LIMIT 1) p", "@Code", strFundCode, "@Name", strFundName)
    End Function

    ''' <summary>
    ''' The fund's approved entry, as FuncINV_sDividendEntrySEL answers it; "0" and no table when
    ''' there is none approved.
    ''' </summary>
    Public Function FuncINV_sDividendEntryVIEW(ByVal strUnqID As String, ByVal strFundCode As String, ByVal strFundName As String, ByVal strAllowOverride As String) As String()
        Return FnFetch(strUnqID, "SELECT " & EntryCols & ", Approve FROM INV_TDivReceivables" & KeyWhere & " AND Approve = 'Y'", "@Code", strFundCode, "@Name", strFundName)
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy and LstModDt of the fund's entry, "0" when there is none.
    ''' </summary>
    Public Overrides Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strFundCode As String, ByVal strFundName As String) As String()
        Return FnSelect(strUnqID, "SELECT SendToEdit, LstModBy, LstModDt FROM INV_TDivReceivables" & KeyWhere, "@Code", strFundCode, "@Name", strFundName)
    End Function
End Class
End Namespace
