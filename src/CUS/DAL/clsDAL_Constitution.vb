Imports TTDataAccess.FRW.TTDataAccess

Namespace CUS.DAL
''' <summary>
''' Constitutions in CUS_tConstitution, one per CONSTCODE. Approve holds the record's state: "N" new
''' and waiting for approval, "M" a change waiting, "Y" approved. Each approved version is copied to
''' CUS_tConstitution_H. The save calls take the screen XML and answer "-1" for done, "0" for not,
''' with the reply's ERRMSG in (1).
''' </summary>
Public Class clsDAL_Constitution
    Inherits clsDAL_ApprvMaster

    ''' <summary>
    ''' The table CUS_tConstitution keyed by CONSTCODE.
    ''' </summary>
    Public Sub New()
        MyBase.New("CUS_tConstitution", "CONSTCODE", "CONSTNAME, SeqOrder, ConstType")
    End Sub

    ''' <summary>
    ''' Stores a new constitution (FnInsRecord).
    ''' </summary>
    Public Function FuncCUS_sInsConstitution(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnInsRecord(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' Approves, rejects or changes a constitution by the request's evOprtnTag (FnUpdRecord).
    ''' </summary>
    Public Function FuncCUS_sUpdConstitution(ByVal strUnqID As String, ByVal strXML As String, ByVal strAllowOverride As String) As String()
        Return FnUpdRecord(strUnqID, strXML)
    End Function

    ''' <summary>
    ''' The stored fields of constitution strCode (without the code), for the modify screen.
    ''' </summary>
    Public Function FuncCUS_sSelConstitution(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelRecord(strUnqID, FieldCols, strCode)
    End Function

    ''' <summary>
    ''' The stored constitution strCode with its code, for the view screen.
    ''' </summary>
    Public Function FuncCUS_sSelConstitutionVW(ByVal strUnqID As String, ByVal strCode As String) As String
        Return FnSelRecord(strUnqID, KeyCol & ", " & FieldCols, strCode)
    End Function

    ''' <summary>
    ''' The approved version HDU_PK_ID = strPKID of the history (without the code).
    ''' </summary>
    Public Function FuncCUS_sSelConstitution_H(ByVal strUnqID As String, ByVal strPKID As String) As String
        Return FnSelHistory(strUnqID, strPKID)
    End Function

    ''' <summary>
    ''' "-1" with DataSet XML whose DCONSTCODE is the name of constitution strCode.
    ''' </summary>
    Public Function FnGetDescFld(ByVal strUnqID As String, ByVal strCode As String) As String()
        Return FnFoundResult(objTxn.FuncGetDataSet(strUnqID, "SELECT CONSTNAME AS DCONSTCODE FROM " & TableName & " WHERE " & KeyCol & " = @Code", "@Code", strCode))
    End Function

    ''' <summary>
    ''' "-1" when constitution strCode is a new record still waiting for approval, which a delete
    ''' withdraws; "0" otherwise.
    ''' </summary>
    Public Function FnConstitutionChk(ByVal strUnqID As String, ByVal strCode As String) As String
        Dim objCnt As Object = objTxn.FuncExecScalar(strUnqID, "SELECT COUNT(*) FROM " & TableName & " WHERE " & KeyCol & " = @Code AND Approve = 'N'", "@Code", strCode)
        Return If(CLng(objCnt) > 0, "-1", "0")
    End Function

    ''' <summary>
    ''' Removes every approval entry of the menu for constitution strCode: "-1".
    ''' </summary>
    Public Function FnDelunauthrecs(ByVal strUnqID As String, ByVal strMnuID As String, ByVal strCode As String, ByVal strLang As String) As String()
        Return objUnAuth.FnDelUnAuthRecs(strUnqID, strMnuID, strCode, strLang)
    End Function

    ''' <summary>
    ''' Deletes the constitution of strXML (the screen's DataSet XML): "-1", or "0" with an ERRMSG
    ''' holding P019 (its text in strLang) when there is none.
    ''' </summary>
    Public Function FuncCUS_sDelConstitution(ByVal strUnqID As String, ByVal strXML As String, ByVal strLang As String) As String()
        Dim strCode As String = objTdll.FnXMLToDS(strXML).Tables(TableName).Rows(0)(KeyCol)
        Dim intRows As Integer = objTxn.FuncExecNonQuery(strUnqID, "DELETE FROM " & TableName & " WHERE " & KeyCol & " = @Code", "@Code", strCode)
        If intRows > 0 Then Return DAComCon.FuncResult("-1")
        Return DAComCon.FuncResult("0", objXMLMsg.FuncAppendMessage("", "P019", "PROCESS", objTdll.FNReadResource("P019", strLang, "MSG"), ""))
    End Function
End Class
End Namespace
