Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The leave-fare claims (LFC/LTA) of employees (OM_EmpLFC), in EMPLFC by BenefitID ("LFC" + the
''' number of the sequence LFC): the journey, the LTA amount and advance, and the leave surrendered
''' with the claim (LFCSurrDay days of type LFCSurrLEvTyp on LFCSurrDt), which the leave balance of
''' clsDAL_LeaveBase counts as taken. The screen saves a claim at once (it has no approval).
''' </summary>
Public Class clsDAL_EmpLFC
    Inherits clsDAL_LeaveBase
    Private Const ClaimWhere As String = " WHERE EmpNo = @Emp AND BenefitID = @ID"

    ''' <summary>
    ''' Claim strBenefitID of employee strEmpNo, its stored fields as columns; "0" when it is not
    ''' stored.
    ''' </summary>
    Public Function FnSelBenefitDetl(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBenefitID As String) As String()
        Return FnFetch(strUnqID, "SELECT * FROM EMPLFC" & ClaimWhere, "@Emp", strEmpNo, "@ID", strBenefitID)
    End Function

    ''' <summary>
    ''' Stores claim strBenefitID of the screen XML (EMPLFC) for employee strEmpNo and takes its number
    ''' from the sequence LFC: "-1"; "0" when the BenefitID is stored.
    ''' </summary>
    Public Function FnInsBenifitMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBenefitID As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM EMPLFC WHERE BenefitID = @ID", "@ID", strBenefitID)) > 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncInsertRow(strUnqID, "EMPLFC", FnXMLRow(strXML, "EMPLFC", "EmpNo", strEmpNo, "BenefitID", strBenefitID))
        FnTakeNumber(strUnqID, strBenefitID, "LFC", "LFC")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Replaces the fields of claim strBenefitID of employee strEmpNo with those of the screen XML:
    ''' "-1"; "0" when it is not stored.
    ''' </summary>
    Public Function FnUpdateBFMst(ByVal strUnqID As String, ByVal strEmpNo As String, ByVal strBenefitID As String, ByVal strXML As String) As String()
        Return FnDone(objTxn.FuncUpdateRow(strUnqID, "EMPLFC", FnXMLRow(strXML, "EMPLFC", "EmpNo", strEmpNo, "BenefitID", strBenefitID), "EmpNo, BenefitID"))
    End Function
End Class
End Namespace
