Imports boUIExt
Imports Xunit

Public Class DbDtMethodsTests
    Private ReadOnly ioHost As New TestHost()

    ''' <summary>The same steps over either source: values, size, insert, remove by filter, field exists.</summary>
    Private Shared Sub Exercise(ByVal loDbds As DBDataSource, ByVal loDt As DataTable)
        ' Starting from empty makes the sizes and row indexes below count only the rows added
        ' here.
        B3060.DbDtMethods.Clear(loDbds, loDt)
        For Each lsLine In {"1", "2", "1"}
            B3060.DbDtMethods.InsertRecord(loDbds, loDt, B3060.DbDtMethods.GetSize(loDbds, loDt), True)
            Dim liRow As Integer = B3060.DbDtMethods.GetOffset(loDbds, loDt)
            B3060.DbDtMethods.SetValue(loDbds, loDt, "U_ItemLine", liRow, lsLine)
            B3060.DbDtMethods.SetValue(loDbds, loDt, "U_BinCode", liRow, "BIN" & liRow)
        Next
        Assert.Equal(3, B3060.DbDtMethods.GetSize(loDbds, loDt))
        Assert.Equal("BIN1", B3060.DbDtMethods.GetValue(loDbds, loDt, "U_BinCode", 1))
        Assert.Equal({0, 2}, B3060.DbDtMethods.SelectRecords(loDbds, loDt, "[U_ItemLine]=1"))
        ' Only row 2 matches both conditions. Removing it leaves 2 rows.
        B3060.DbDtMethods.RemoveRecords(loDbds, loDt, "[U_ItemLine]=1 and [U_BinCode]=""BIN2""")
        Assert.Equal(2, B3060.DbDtMethods.GetSize(loDbds, loDt))
        Assert.True(B3060.DbDtMethods.FieldExists(loDbds, loDt, "U_BinCode"))
        Assert.False(B3060.DbDtMethods.FieldExists(loDbds, loDt, "U_Nothing"))
        ' An empty field name counts as absent.
        Assert.False(B3060.DbDtMethods.FieldExists(loDbds, loDt, ""))
    End Sub

    <Fact>
    Public Sub WorksOnADataTable()
        Dim loDt As DataTable = DataTable.GetDataTable(False)
        ' The query matches no rows, so the table gets @B3DOC3's columns and starts empty.
        loDt.ExecuteQuery("select * from [@B3DOC3] where 1 = 0")
        Exercise(Nothing, loDt)
        Assert.Equal("2", B3060.DbDtMethods.GetValue(Nothing, loDt, "U_ItemLine", 1))
    End Sub

    <Fact>
    Public Sub WorksOnADBDataSource()
        Dim loDbds As New DBDataSource("@B3DOC3")
        Exercise(loDbds, Nothing)
        Assert.Equal("2", B3060.DbDtMethods.GetValue(loDbds, Nothing, "U_ItemLine", 1))
    End Sub

    <Fact>
    Public Sub WithoutASourceReadsNothing()
        ' With both sources Nothing, each method returns its empty result: "", 0, Nothing and
        ' False.
        Assert.Equal("", B3060.DbDtMethods.GetValue(Nothing, Nothing, "U_ItemLine", 0))
        Assert.Equal(0, B3060.DbDtMethods.GetSize(Nothing, Nothing))
        Assert.Null(B3060.DbDtMethods.SelectRecords(Nothing, Nothing, "[U_ItemLine]=1"))
        Assert.False(B3060.DbDtMethods.FieldExists(Nothing, Nothing, "U_ItemLine"))
    End Sub
End Class
