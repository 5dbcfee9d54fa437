Imports TTDataAccess.FRW.TTDataAccess

Namespace Global.WELNONOFRW.FRW.TTSeqCreator
''' <summary>
''' Number sequences by purpose and branch, kept in TT_tSequence. Each method answers DataSet XML
''' with the number in the column "Value". A sequence that was never initialized starts at 1. A
''' purpose is named without regard to case ("Cus" and "CUS" are one sequence), as on the original server.
''' </summary>
Public Class DAComCon_SeqCreator
    Private ReadOnly objTxn As New DAComCon
    Private Const KeyWhere As String = " WHERE Purpose = @Pur COLLATE NOCASE AND BrID = @Br"

    Private Function FnValueXML(ByVal lngValue As Long, Optional ByVal strChanged As String = Nothing) As String
        Dim dsOut As New DataSet
        Dim dtOut As DataTable = dsOut.Tables.Add("Table")
        dtOut.Columns.Add("Value", GetType(String))
        If strChanged IsNot Nothing Then dtOut.Columns.Add("Changed", GetType(String))
        Dim drOut As DataRow = dtOut.Rows.Add(lngValue.ToString())
        If strChanged IsNot Nothing Then drOut("Changed") = strChanged
        Return dsOut.GetXml()
    End Function

    ''' <summary>
    ''' The last number given, and the step; Nothing when the sequence has no row yet.
    ''' </summary>
    Private Function FnReadSeq(ByVal strUnqID As String, ByVal strPurpose As String, ByVal strBrID As String) As DataRow
        Dim dsSeq As DataSet = objTxn.FuncGetDataSet(strUnqID, "SELECT CurVal, IncrBy FROM TT_tSequence" & KeyWhere, "@Pur", strPurpose, "@Br", If(strBrID, ""))
        Return If(dsSeq.Tables(0).Rows.Count = 0, Nothing, dsSeq.Tables(0).Rows(0))
    End Function

    ''' <summary>
    ''' Creates the sequence so that its first number is intStartVal, counting by intIncrBy.
    ''' </summary>
    Public Function InitializeSeqProperties(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal intStartVal As Long = 1, Optional ByVal intIncrBy As Long = 1,
                                            Optional ByVal objMinLen As Object = Nothing, Optional ByVal strBrID As String = "", Optional ByVal objUnused1 As Object = Nothing, Optional ByVal objUnused2 As Object = Nothing,
                                            Optional ByVal objUnused3 As Object = Nothing, Optional ByVal objUnused4 As Object = Nothing, Optional ByVal objUnused5 As Object = Nothing, Optional ByVal objUnused6 As Object = Nothing) As String
        objTxn.FuncExecNonQuery(strUnqID, "INSERT OR IGNORE INTO TT_tSequence (Purpose, BrID, CurVal, IncrBy) VALUES (@Pur, @Br, @Cur, @Inc)",
                                "@Pur", strPurpose, "@Br", If(strBrID, ""), "@Cur", intStartVal - intIncrBy, "@Inc", intIncrBy)
        Return FnValueXML(intStartVal)
    End Function

    ''' <summary>
    ''' The last number given, or "" when the sequence does not exist yet.
    ''' </summary>
    Public Function GetCurrentValue(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As String
        Dim drSeq As DataRow = FnReadSeq(strUnqID, strPurpose, strBrID)
        Return If(drSeq Is Nothing, "", FnValueXML(CLng(drSeq("CurVal"))))
    End Function

    ''' <summary>
    ''' The number the next record will get. It is only shown: SetNextValue takes it.
    ''' </summary>
    Public Function GetNextValue(ByVal strUnqID As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "", Optional ByVal strSuffix As String = "", Optional ByVal strLocation As String = "") As String
        Dim drSeq As DataRow = FnReadSeq(strUnqID, strPurpose, strBrID)
        Return FnValueXML(If(drSeq Is Nothing, 1, CLng(drSeq("CurVal")) + CLng(drSeq("IncrBy"))))
    End Function

    ''' <summary>
    ''' The number SetNextValue takes for strCurVal, without taking it: strCurVal while it is still
    ''' free (not below the next number), else the next free number.
    ''' </summary>
    Public Function GetValueToTake(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Long
        Dim drSeq As DataRow = FnReadSeq(strUnqID, strPurpose, strBrID)
        Dim lngNext As Long = If(drSeq Is Nothing, 1, CLng(drSeq("CurVal")) + CLng(drSeq("IncrBy")))
        Dim lngGiven As Long
        Return If(Long.TryParse(strCurVal, lngGiven) AndAlso lngGiven >= lngNext, lngGiven, lngNext)
    End Function

    ''' <summary>
    ''' Takes the number strCurVal that GetNextValue showed: "Changed" "0" with that number while it
    ''' is still free, else "1" with the next free number, which is taken instead.
    ''' </summary>
    Public Function SetNextValue(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strPrefix As String = "", Optional ByVal strBrID As String = "") As String
        Dim lngNext As Long = TakeValue(strUnqID, strCurVal, strPurpose, strBrID)
        Dim lngGiven As Long
        Return FnValueXML(lngNext, If(Long.TryParse(strCurVal, lngGiven) AndAlso lngGiven = lngNext, "0", "1"))
    End Function

    ''' <summary>
    ''' Takes the number GetValueToTake answers for strCurVal, and answers it.
    ''' </summary>
    Public Function TakeValue(ByVal strUnqID As String, ByVal strCurVal As String, ByVal strPurpose As String, Optional ByVal strBrID As String = "") As Long
        If FnReadSeq(strUnqID, strPurpose, strBrID) Is Nothing Then InitializeSeqProperties(strUnqID, strPurpose, 1, 1, Nothing, strBrID)
        Dim lngNext As Long = GetValueToTake(strUnqID, strCurVal, strPurpose, strBrID)
        objTxn.FuncExecNonQuery(strUnqID, "UPDATE TT_tSequence SET CurVal = @Cur" & KeyWhere, "@Cur", lngNext, "@Pur", strPurpose, "@Br", If(strBrID, ""))
        Return lngNext
    End Function
End Class
End Namespace
