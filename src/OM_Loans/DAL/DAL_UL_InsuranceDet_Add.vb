Namespace Loans_DAL
''' <summary>
''' The life and property insurance of a loan file, in Lon_tULInsuranceDet, one per branch and file
''' number. Approve holds the record's state: "N" new and waiting for approval, "Y" approved; a
''' change waits in the approval queue alone. The save calls take the screen XML wrapped in MAINTAG
''' and answer "-1" for done, "0" for not.
''' </summary>
Public Class DAL_UL_InsuranceDet_Add
    Inherits DAL_LoanMstBase

    Public Sub New()
        MyBase.New("Lon_tULInsuranceDet", "SAM_tDSAgentMst", "BrID,FileNumber", "Approve", strSeqPurpose:="FileNumber")
    End Sub

    ''' <summary>
    ''' The grid of the screen: the insurance of file strFileNo, one row a branch.
    ''' </summary>
    Public Function FuncSelDSA_GRD(ByVal strUnqID As String, ByVal strFileNo As String) As String()
        Return FnDSAnswer(strUnqID,
            "SELECT BrID, FileNumber, Lpolicynumber, Lvaldt, Ppolicynumber, Pvaldt, Approve FROM " & TableName & " WHERE FileNumber = @ID ORDER BY BrID", "@ID", strFileNo)
    End Function

    ''' <summary>
    ''' Stores the insurance of a new file as waiting for approval; "0" with the branch as Msg when
    ''' the branch has the file already.
    ''' </summary>
    Public Function FnSAM_sInsDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String) As String()
        Dim drIns As DataRow = FnRow(strXML)
        If FnKeyCount(strUnqID, drIns) > 0 Then Return FnMsg(drIns("BrID"))
        Return FnInsertNew(strUnqID, drIns)
    End Function

    ''' <summary>
    ''' "A" writes the screen's values and marks the record approved. "R" drops a new record and
    ''' keeps an approved one as it was. "0" when the branch has no record of the file.
    ''' </summary>
    Public Function FnSAM_sUPDDSAgentDetls(ByVal strUnqID As String, ByVal strXML As String, ByVal strOprtn As String) As String()
        Return FnApprReject(strUnqID, strXML, strOprtn)
    End Function
End Class
End Namespace
