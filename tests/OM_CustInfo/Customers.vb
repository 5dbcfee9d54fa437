Imports Xunit

''' <summary>
''' The customer master screens (OM_CustomerMaster and the two that carry its code under other
''' names) through the start, on a fresh database that holds an approved individual constitution.
''' </summary>
Public Class Customers
    Private ReadOnly Scr, Example As String

    Public Sub New(ByVal strScr As String, ByVal strExample As String)
        Scr = strScr
        Example = strExample
        FreshDB()
        Dim arrInd() As String = {"CUS_tConstitution/CONSTCODE=IND", "CUS_tConstitution/CONSTNAME=Individual", "CUS_tConstitution/SeqOrder=1", "CUS_tConstitution/ConstType=Individual"}
        [Call]("clsCUSConstitution", "FnSetToDB", Request("constitution_new.xml", arrInd), "false")
        [Call]("clsCUSConstitution", "FnSetToDB", Request("constitution_new.xml", arrInd.Concat({"evOprtnTag=A", "evUsrId=CHECKER"}).ToArray()), "false")
    End Sub

    ''' <summary>
    ''' A save of the example with the entity values and fields changed, AllowOverride strOverride.
    ''' </summary>
    Public Function Save(ByVal strOverride As String, ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnSetToDB", Request(Example, arrSet), strOverride)
    End Function

    ''' <summary>
    ''' The approval of customer strCusID by user strUser.
    ''' </summary>
    Public Function Approve(ByVal strCusID As String, Optional ByVal strUser As String = "CHECKER") As String()
        Return Save("false", "evOprtnTag=A", "evUsrId=" & strUser, "CUS_tCusMst/CusID=" & strCusID, "TBLCONTROL/AutoNum=" & strCusID)
    End Function

    Public Function Fetch(ParamArray arrSet() As String) As String()
        Return [Call](Scr, "FnFetchFrmDB", Request(Example, arrSet))
    End Function

    ''' <summary>
    ''' The main job: a new customer waits, is approved with its share account, dependant, identity,
    ''' charges and address, and is opened again.
    ''' </summary>
    Public Sub NewCustomerIsSavedApprovedAndFetched()
        Assert.Equal("P010 P006", MessageIDs(Save("false")(1)))
        Assert.Equal("1|N", Query("SELECT CusID || '|' || Approve FROM CUS_tCusMst"))
        Assert.Equal("P003", MessageIDs(Approve("1")(1)))
        Assert.Equal("Y|SH01|Kiran Rao|ABCDE1234F|ADMFEE SHRFEE|Y", Query("SELECT m.Approve || '|' || a.PrdID || '|' || d.DepndLName || '|' || i.IdNo || '|' || " &
            "(SELECT group_concat(ChargeID, ' ') FROM CUS_tAcctCharges WHERE Approve = 'Y') || '|' || ad.APPROVE FROM CUS_tCusMst m JOIN CUS_tShrAcctMst a ON a.AcctID = m.CusID " &
            "JOIN CUS_tDependentDetl d ON d.CusID = m.CusID JOIN CUS_tMemSubmittedId i ON i.CusID = m.CusID JOIN SAM_tAddDetl ad ON ad.PURPOSE = 'CUS' AND ad.ID = m.CusID"))
        Dim arrRes() As String = Fetch("evOprtnTag=M", "CUS_tCusMst/CusID=1", "CUS_tCusMst/MemLName=", "CUS_tAcctCharges/ChargeID=")
        Assert.Equal("-1", arrRes(0))
        Assert.Equal("Asha Rao", Field(arrRes(1), "CUS_tCusMst/MemLName"))
        Assert.Equal("ADMFEE|SHRFEE", Field(arrRes(1), "CUS_tAcctCharges/ChargeID"))
        Assert.Contains("Kiran Rao", Field(arrRes(1), "CUS_tGeneral/Detail_GrdXml"))
        Assert.Contains("12 Hill Road", Field(arrRes(1), "TBLCONTROL/ADDRESS"))
    End Sub

    ''' <summary>
    ''' A change of customer 2 (Meena Iyer) to customer 1's name, birth date and gender is refused
    ''' with customer 1; overridden it takes the next SNo, and its approval stores the new CheckSum.
    ''' </summary>
    Public Sub ChangeToADuplicateIsRefused()
        Save("false")
        Approve("1")
        Save("false", "evDateTime=20261215100000", "CUS_tCusMst/MemLName=Meena Iyer", "CUS_tCusMst/DOB=02-03-1988")
        Approve("2")
        Dim arrChange() As String = {"evOprtnTag=MC", "evDateTime=20261215110000", "CUS_tCusMst/CusID=2", "TBLCONTROL/AutoNum=2", "CUS_tCusMst/CheckSum=Meer02031988F"}
        Dim arrRes() As String = Save("false", arrChange)
        Assert.Equal("0", arrRes(0))
        Assert.Contains("<CusID>1</CusID>", arrRes(1))
        Assert.Equal("P001", MessageIDs(Save("true", arrChange)(1)))
        Approve("2")
        Assert.Equal("Asao12051980F|2", Query("SELECT CheckSum || '|' || SNo FROM CUS_tCusMst WHERE CusID = '2'"))
    End Sub
End Class
