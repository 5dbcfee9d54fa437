Imports TTDataAccess.FRW.TTDataAccess

Namespace DAL_CustInfo
''' <summary>
''' The dearness-allowance (DA) rates by date (OM_DAdetails), in PAY_tDAMst: DAFactor, the DA in per
''' cent of basic pay, in force from DADt once approved. A new rate waits for approval (Approve "N")
''' and may be changed until it is approved ("Y").
''' </summary>
Public Class clsDAL_DAdetails
    Inherits clsDAL_PayBase

    ''' <summary>
    ''' The rate strDAID (DAdt, DAfactor, Approve); "0" when it is not stored.
    ''' </summary>
    Public Function FnPAY_sSelDAID(ByVal strUnqID As String, ByVal strDAID As String) As String()
        Return FnFetch(strUnqID, "SELECT DADt AS DAdt, DAFactor AS DAfactor, Approve FROM PAY_tDAMst WHERE DAID = @ID", "@ID", strDAID)
    End Function

    ''' <summary>
    ''' Records the new rate strDAID of the screen XML (TBLCONTROL DAFactor, DADt) as waiting for
    ''' approval and takes its number from the sequence DaID: "-1"; "0" when the DAID is stored.
    ''' </summary>
    Public Function FnGetDA(ByVal strUnqID As String, ByVal strDAID As String, ByVal strXML As String) As String()
        If CLng(objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM PAY_tDAMst WHERE DAID = @ID", "@ID", strDAID)) > 0 Then Return DAComCon.FuncResult("0")
        objTxn.FuncInsertRow(strUnqID, "PAY_tDAMst", FnXMLRow(strXML, "TBLCONTROL", "DAID", strDAID, "Approve", "N"))
        FnTakeNumber(strUnqID, strDAID, "", "DaID")
        Return DAComCon.FuncResult("-1")
    End Function

    ''' <summary>
    ''' Changes DAFactor and DADt of rate strDAID to those of the screen XML while it waits for
    ''' approval: "-1"; "0" when no such rate waits.
    ''' </summary>
    Public Function FuncUpdDA(ByVal strUnqID As String, ByVal strDAID As String, ByVal strXML As String) As String()
        Dim drCtl As DataRow = FnXMLRow(strXML, "TBLCONTROL")
        Return FnDone(objTxn.FuncExecNonQuery(strUnqID, "UPDATE PAY_tDAMst SET DAFactor = @Fac, DADt = @Dt WHERE DAID = @ID AND Approve = 'N'",
                                              "@Fac", drCtl("DAFactor"), "@Dt", drCtl("DADt"), "@ID", strDAID))
    End Function

    ''' <summary>
    ''' Approves rate strDAID: from its DADt it is the rate in force. "-1"; "0" when it does not wait.
    ''' </summary>
    Public Function ApproveDA(ByVal strUnqID As String, ByVal strDAID As String) As String()
        Return FnDone(objTxn.FuncExecNonQuery(strUnqID, "UPDATE PAY_tDAMst SET Approve = 'Y' WHERE DAID = @ID AND Approve = 'N'", "@ID", strDAID))
    End Function
End Class
End Namespace
