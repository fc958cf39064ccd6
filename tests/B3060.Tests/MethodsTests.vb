Imports Xunit

''' <summary>
''' Checks the B3060.Methods helpers against the demo data: user, employee, batch and bin lookups,
''' the serial-number field picked from the company's sriuniqfld setting, and date parsing with
''' weekday names. Unknown or empty keys must give an empty string or False.
''' </summary>
Public Class MethodsTests
    ''' <summary>
    ''' Building the host runs demo.sql, so each test starts from the demo company data that the
    ''' lookups read.
    ''' </summary>
    Private ReadOnly ioHost As New TestHost()

    <Fact>
    Public Sub LookUpsReadTheCompanyTables()
        Assert.Equal("1", B3060.Methods.GetUserID("manager"))
        Assert.Equal("", B3060.Methods.GetUserID("nobody"))
        Assert.Equal("", B3060.Methods.GetUserID(""))
        Assert.Equal("10", B3060.Methods.GetEmpID("manager"))
        Assert.Equal("", B3060.Methods.GetEmpID("clerk"))
        Assert.Equal("", B3060.Methods.GetEmpID(""))
        Assert.True(B3060.Methods.IsItemManBatchNum("A001"))
        Assert.False(B3060.Methods.IsItemManBatchNum("B001"))
        Assert.False(B3060.Methods.IsItemManBatchNum(""))
        Assert.True(B3060.Methods.IsLocBinActivate("W01"))
        Assert.False(B3060.Methods.IsLocBinActivate("W02"))
        Assert.False(B3060.Methods.IsLocBinActivate(""))
    End Sub

    <Fact>
    Public Sub SerialNumberFieldFollowsTheCompanySetting()
        For Each loCase In {("2", "MnfSerial"), ("4", "LotNumber"), ("1", "DistNumber")}
            ' Each case rewrites the company setting, then expects its field name: 2 gives
            ' MnfSerial, 4 LotNumber and 1 DistNumber.
            boUIExt.Database.Execute("update oadm set sriuniqfld = '" & loCase.Item1 & "'")
            Assert.Equal(loCase.Item2, B3060.Methods.GetDfltSerialNumberUid())
        Next
        ' With the setting back at 2, passing True still yields DistNumber, so the flag overrides
        ' the setting.
        boUIExt.Database.Execute("update oadm set sriuniqfld = '2'")
        Assert.Equal("DistNumber", B3060.Methods.GetDfltSerialNumberUid(True))
    End Sub

    <Fact>
    Public Sub DatesReadBothForms()
        Dim lsDate As String = "20261215"
        Assert.Equal(New Date(2026, 12, 15), B3060.Methods.GetStandardDate(lsDate))
        ' GetStandardDate rewrites its argument in place, from the compact yyyyMMdd form to the
        ' dashed one.
        Assert.Equal("2026-12-15", lsDate)
        Assert.Equal(New Date(2026, 12, 15), B3060.Methods.GetStandardDate("2026-12-15"))
        Assert.Equal("星期二", B3060.Methods.GetWeekWorkByDate(New Date(2026, 12, 15)))
    End Sub
End Class
