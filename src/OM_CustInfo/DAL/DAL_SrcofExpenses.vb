Namespace DAL_CustInfo
''' <summary>
''' A customer's regular expenses (OM_SrcofExpenses): the grid TBLCONTROL/Address_GrdXml of the screen, kept in CUS_tExpenses.
''' </summary>
Public Class DAL_SrcofExpenses
    Inherits DAL_CusGrid

    Public Sub New()
        MyBase.New("CUS_tExpenses", "CUS_tCusMst", "CUS_tExpenses", "TBLCONTROL", "Address_GrdXml")
    End Sub

    ''' <summary>
    ''' Saves the grid (approved at once, waiting as new, or marked as changed); "-1", with an
    ''' ERRMSG (P006) when it waits.
    ''' </summary>
    Public Function FnInsMemSrcExp(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String, ByVal strEditMode As String,
                        ByVal strAprvList As String, ByVal intAuthDtl As Integer, ByVal strAllowOverride As String, ByVal strOprtn As String, ByVal strLang As String) As String()
        Return FnSaveGrid(strUnqID, strXML, strLogDt, strUsrID)
    End Function

    ''' <summary>
    ''' strAction "R" rejects what waits ("0" when nothing does); any other approves the screen's grid.
    ''' </summary>
    Public Function FnUpdMemSrcExp(ByVal strMnuID As String, ByVal strUnqID As String, ByVal strXML As String, ByVal strLogDt As String, ByVal strUsrID As String,
                        ByVal strAction As String, ByVal intRecFound As Integer, ByVal strOprtn As String, ByVal strLang As String) As String()
        Return FnUpdGrid(strUnqID, strXML, strLogDt, strUsrID, strAction)
    End Function

    ''' <summary>
    ''' Deletes the customer's grid and its history; "0" with P019 when none is stored.
    ''' </summary>
    Public Function FnDelSrcExp(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strXML As String, ByVal strOprtn As String, ByVal strBrID As String, ByVal strCusID As String, ByVal strLang As String) As String()
        Return FnDelGrid(strUnqID, strBrID, strCusID, strLang)
    End Function

    ''' <summary>
    ''' "-1" when the customer's grid is open for editing (it waits for approval), else "0".
    ''' </summary>
    Public Function FnSrcExpseditChk(ByVal strUnqID As String, ByVal strBrID As String, ByVal strCusID As String) As String
        Return FnDirDtlseditChk(strUnqID, strBrID, strCusID)
    End Function
End Class
End Namespace
