Imports TTDataAccess.FRW.TTDataAccess

Namespace BL_CustInfo
''' <summary>
''' The checks of the customer master screens on the customer of the screen XML (CUS_tCusMst, key
''' BrId and CusID). A check that refuses answers "0" with the screen XML and its message in (1).
''' </summary>
Public Class clsBL_CustomerMaster
    Protected ReadOnly objTxn As New DAComCon
    Protected ReadOnly objTdll As New WELNONOFRW.FRW.TTDeveloper.StrManip
    Protected ReadOnly objXMLMsg As New WELNONOFRW.FRW.TTXMLMessage.clsXMLMessage
    Protected Const MstTable As String = "CUS_tCusMst"
    Public Property ScrXmlSchema As String
    Public Property ScrXmlCaption As String

    ''' <summary>
    ''' The customer row of the screen XML.
    ''' </summary>
    Protected Function FnCustomer(ByVal strXML As String) As DataRow
        Return objTdll.FnXMLTableToDS(strXML, MstTable).Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' "0" with the screen XML and message strMsgID, the caption of column strCol filled in.
    ''' </summary>
    Protected Function FnRefuse(ByVal strXML As String, ByVal strMsgID As String, ByVal strCol As String) As String()
        Return DAComCon.FuncResult("0", objXMLMsg.FuncAddMessage(strXML, ScrXmlSchema, strMsgID, "VALIDATION", objXMLMsg.FnGetMsg(strMsgID, "en-US", strCol, MstTable, ScrXmlCaption), strCol))
    End Function

    ''' <summary>
    ''' The duplicate check: "0" with DataSet XML of the stored customers other than strCustId whose
    ''' CheckSum is the one the screen's name, birth date and gender give, as the screen builds it
    ''' (BrID, CusID, MemLName, CheckSum, SNo; highest SNo first); "-1" when there is none.
    ''' </summary>
    Public Overridable Function FnChkSum(ByVal strUnqID As String, ByVal strXML As String, ByVal strCustId As String, ByVal AllowOverride As Object) As String()
        Dim drCus As DataRow = FnCustomer(strXML)
        Dim dsSum As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT BrID, CusID, MemLName, CheckSum, COALESCE(NULLIF(SNo, ''), '0') AS SNo FROM " & MstTable &
                                                     " WHERE CheckSum = @Sum AND NOT (BrID = @Br AND CusID = @Cus) ORDER BY CAST(SNo AS INTEGER) DESC",
                                                     "@Sum", DAL_CustInfo.clsDAL_CustomerMaster.FnCheckSum(drCus), "@Br", drCus("BrId"), "@Cus", strCustId)
        If dsSum.Tables(0).Rows.Count = 0 Then Return DAComCon.FuncResult("-1")
        Return DAComCon.FuncResult("0", objTdll.FnDSToXML(dsSum))
    End Function

    ''' <summary>
    ''' The key check: "-1" when the branch BrId is in the branch master, else "0" with V002.
    ''' </summary>
    Public Overridable Function FnKeyvaldtn(ByVal strUnqID As String, ByVal strXML As String) As String()
        If objTxn.FuncExecScalar(strUnqID, "SELECT 1 FROM SAM_tBrMst WHERE BrID = @Br", "@Br", FnCustomer(strXML)("BrId")) Is Nothing Then Return FnRefuse(strXML, "V002", "BrId")
        Return DAComCon.FuncResult("-1", strXML)
    End Function

    ''' <summary>
    ''' "-1" when the customer BrId/CusID is stored (approved or waiting), else "0" with V025. The
    ''' exit screen's XML is checked for the employee's exit (FnChkEmpExit).
    ''' </summary>
    Public Overridable Function FnChkExists(ByVal strUnqID As String, ByVal strXML As String) As String()
        If FnIsEmpExit(strXML) Then Return FnChkEmpExit(strUnqID, strXML)
        Dim drCus As DataRow = FnCustomer(strXML)
        If objTxn.FuncExecScalar(strUnqID, "SELECT 1 FROM " & MstTable & " WHERE BrID = @Br AND CusID = @Cus", "@Br", drCus("BrId"), "@Cus", drCus("CusID")) Is Nothing Then Return FnRefuse(strXML, "V025", "CusID")
        Return DAComCon.FuncResult("-1", strXML)
    End Function
End Class
End Namespace
