Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The salary account of an employee (OM_SalaryAccountLink): SAM_tSalaryAcctLink holds one link per
''' branch, employee and account type (BrID, EmpID, AcctType) with the account (AcctId), whether it is
''' a head-office account (ISHOAcct) and the business operation (OprtnName). Approve "N" new and
''' waiting for approval, "Y" approved. The screen's leftovers of an insurance proposal screen read
''' the screen group (TT_tScrGroup) and a proposal's insurance (INS_tCompanyEnt).
''' </summary>
Public Class DAL_SalaryAccountLink
    Private ReadOnly objTxn As New DAComCon
    Private ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Private Const LinkTable As String = "SAM_tSalaryAcctLink"
    Private Const KeyWhere As String = " WHERE BrID = @Br AND EmpID = @Emp AND AcctType = @Type"

    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' The screen's link (TBLCONTROL) and its user and date (evUsrId, evLogDt) as query parameters.
    ''' </summary>
    Private Function FnLinkParams(ByVal strXML As String) As Object()
        Dim drLink As DataRow = objTdll.FnXMLTableToDS(strXML, "TBLCONTROL").Tables(0).Rows(0)
        Dim drEnt As DataRow = objTdll.FnXMLTableToDS(strXML, "ENTITY").Tables(0).Rows(0)
        Return {"@Br", drLink("BranchID"), "@Emp", drLink("EmployeeID"), "@Type", drLink("AccountType"), "@Acct", drLink("AccountNo"),
                "@HO", drLink("IsHoAccount"), "@Oprtn", drLink("BusinessOperation"), "@By", drEnt("evUsrId"), "@Dt", drEnt("evLogDt")}
    End Function

    ''' <summary>
    ''' Stores the screen's link waiting for approval: "-1", or "0" when the employee already has a
    ''' link of that account type.
    ''' </summary>
    Public Function FnInsurance_Details(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "INSERT OR IGNORE INTO " & LinkTable & " (BrID, EmpID, AcctType, AcctId, ISHOAcct, OprtnName, Approve, SendToEdit, CrtdBy, CrtdDt)" &
                                                         " VALUES (@Br, @Emp, @Type, @Acct, @HO, @Oprtn, 'N', 'Y', @By, @Dt)", FnLinkParams(strXML))
        Return DAComCon.FuncResult(If(intRows > 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' Stores the screen's link as approved, a new one or over the stored one: "-1". The two flags
    ''' the screen passes ("y", "y") are not read.
    ''' </summary>
    Public Function FnUpdate(ByVal strUnqID As String, ByVal strXML As String, ByVal strDFFlag As String, ByVal strNDFFlag As String) As String()
        objTxn.FuncExecNonQuery(strUnqID, "INSERT INTO " & LinkTable & " (BrID, EmpID, AcctType, AcctId, ISHOAcct, OprtnName, Approve, SendToEdit, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt)" &
                                " VALUES (@Br, @Emp, @Type, @Acct, @HO, @Oprtn, 'Y', 'N', @By, @Dt, @By, @Dt) ON CONFLICT (BrID, EmpID, AcctType) DO UPDATE SET AcctId = excluded.AcctId," &
                                " ISHOAcct = excluded.ISHOAcct, OprtnName = excluded.OprtnName, Approve = 'Y', SendToEdit = 'N', LstApprvdBy = @By, LstApprvdDt = @Dt", FnLinkParams(strXML))
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' "-1" with the stored link (BrID, EmpID, AcctType, ISHOAcct, OprtnName, AcctId); "0" when
    ''' there is none.
    ''' </summary>
    Public Function FnGetARCAmt(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpID As String, ByVal strAcctType As String) As String()
        Return objTxn.FuncGetResult(strUnqID, "SELECT BrID, EmpID, AcctType, ISHOAcct, OprtnName, AcctId FROM " & LinkTable & KeyWhere, "-1", "0", "@Br", strBrID, "@Emp", strEmpID, "@Type", strAcctType)
    End Function

    ''' <summary>
    ''' "-1" when the employee has no approved link of the account type (a new one may be made), "0"
    ''' when it has.
    ''' </summary>
    Public Function FnAcctExists(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpID As String, ByVal strAcctType As String) As String()
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & LinkTable & KeyWhere & " AND Approve = 'Y'", "@Br", strBrID, "@Emp", strEmpID, "@Type", strAcctType)
        Return DAComCon.FuncResult(If(CLng(objCnt) = 0, "-1", "0"))
    End Function

    ''' <summary>
    ''' "-1" with SendToEdit, LstModBy and LstModDt of the link keyed by the three values (the screen
    ''' passes its Table's BrID, PrdID and ProposalNo); "0" when there is none.
    ''' </summary>
    Public Function FnFetchRecStatus(ByVal strUnqID As String, ByVal strBrID As String, ByVal strEmpID As String, ByVal strAcctType As String) As String()
        Return objTxn.FuncGetResult(strUnqID, "SELECT SendToEdit, COALESCE(LstModBy, CrtdBy) AS LstModBy, COALESCE(LstModDt, CrtdDt) AS LstModDt FROM " & LinkTable & KeyWhere, "-1", "0",
                       "@Br", strBrID, "@Emp", strEmpID, "@Type", strAcctType)
    End Function

    ''' <summary>
    ''' The group of screen strScrID in TT_tScrGroup ("INS" for the insurance screens); "" when it has
    ''' none.
    ''' </summary>
    Public Function FnFetchGroupID(ByVal strUnqID As String, ByVal strScrID As String) As String
        Return Convert.ToString(objTxn.FuncExecScalar(strUnqID, "SELECT GrpID FROM TT_tScrGroup WHERE ScrID = @Scr", "@Scr", strScrID))
    End Function

    ''' <summary>
    ''' The insurance of proposal strProposalNo of product strPrdID in its branch (group strGrpID), as
    ''' one row of a table named Table (PolicyTerm, InsuranceRate, InsurancePremium) with "1"; "-1"
    ''' when there is none.
    ''' </summary>
    Public Function FnFetchInsDetails(ByVal strUnqID As String, ByVal strBrID As String, ByVal strPrdID As String, ByVal strProposalNo As String, ByVal strGrpID As String) As String()
        Return objTxn.FuncGetResult(strUnqID, "SELECT PolicyTerm, InsuranceRate, InsurancePremium FROM INS_tCompanyEnt WHERE BrID = @Br AND PrdID = @Prd AND ProposalNo = @No AND GrpID = @Grp", "1", "-1",
                       "@Br", strBrID, "@Prd", strPrdID, "@No", strProposalNo, "@Grp", strGrpID)
    End Function
End Class
End Namespace
