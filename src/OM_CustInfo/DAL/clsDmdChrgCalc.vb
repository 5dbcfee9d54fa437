Imports TTDataAccess.FRW.TTDataAccess

''' <summary>
''' The charges of a product by its charge rules (SAM_tPrdChrg): a charge (ChargeID) has slabs of the
''' amount it is charged on (SlabFrom to SlabTo), each with a fixed amount and a percentage of that
''' amount, and the due type (OptnTypeID) the charge is raised under.
''' </summary>
Public Class clsDmdChrgCalc
    Private ReadOnly objTxn As New DAComCon

    ''' <summary>
    ''' The charge of rule strPrdChrgID of product strPrdID on the amount strAmt: a DataSet of one row,
    ''' ChrgAmt (FixedAmt plus ChrgPct percent of the amount, in the slab that holds the amount,
    ''' rounded to 2 places; 0 when no slab holds it) and OptnTypeID. The period (years, months,
    ''' days, days counted) is passed by the screens; the slabs are by amount only.
    ''' </summary>
    Public Function FnChrgRoutine(ByVal strUnqID As String, ByVal strPrdID As String, ByVal strPrdChrgID As String, ByVal strAmt As String,
                                  ByVal strYrs As String, ByVal strMnths As String, ByVal strDays As String, ByVal strCalcDays As String) As DataSet
        Dim dblAmt As Double = clsInstLdgrPosting.FnAmt(strAmt)
        Return objTxn.FuncGetDataSet(strUnqID, "SELECT ROUND(COALESCE(MAX(CASE WHEN @Amt BETWEEN SlabFrom AND SlabTo THEN FixedAmt + @Amt * ChrgPct / 100.0 END), 0), 2) AS ChrgAmt," &
                                     " MAX(OptnTypeID) AS OptnTypeID FROM SAM_tPrdChrg WHERE PrdID = @Prd AND ChargeID = @Chrg",
                                     "@Amt", dblAmt, "@Prd", strPrdID, "@Chrg", strPrdChrgID)
    End Function
End Class
