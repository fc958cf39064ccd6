Imports Xunit

Public Class B3S034Tests
    Private ReadOnly ioHost As New TestHost()

    <Fact>
    Public Sub OpensOnTheLineWithItsBins()
        ioHost.OpenDocument("deliv.xml", "38", "B001 W01 10", "B001 W01 4")
        ioHost.Run("mode ok", "dblclick 38 BinAlloc 2", "combo AutoAlloc 1", "click 1")
        Assert.Contains("form B3S034 (B3S034) opened, modal", ioHost.Run("ctrltab 38 BinAlloc 2"))
        Assert.Equal({"1", "2"}, ioHost.Column("Mtx_10", "ItemLine"))
        Assert.Equal({"10", "0"}, ioHost.Column("Mtx_10", "OpenQty"))
        Assert.Equal(2, ioHost.Matrix("Mtx_10").ActiveRow)
        Assert.Equal({"W01-B-01"}, ioHost.Column("Mtx_20", "BinCode"))
    End Sub

    <Fact>
    Public Sub OpensEditableForADocumentThatAnswersNothing()
        ' A bare document answers no registration query. The assertion shows the bin form still
        ' opens, in OK mode.
        ioHost.OpenBareDocument("deliv.xml", "B001 W01 10")
        Assert.Contains("form B3S034 (B3S034) opened, modal", ioHost.Run("dblclick 38 BinAlloc 1"))
        Assert.Equal(boUIExt.BoFormMode.fm_OK_MODE, ioHost.Form.Mode)
    End Sub

    <Fact>
    Public Sub OpensOnTheFirstLineWhenTheFathersLineIsNotListed()
        ' A third line with quantity 0 is not listed, so the form falls back to row 1 without an
        ' error.
        ioHost.OpenDocument("recp.xml", "38", "B001 W01 10", "B001 W01 4", "B001 W01 0")
        Assert.DoesNotContain("error", ioHost.Run("dblclick 38 BinAlloc 3"))
        Assert.Equal(1, ioHost.Matrix("Mtx_10").ActiveRow)
    End Sub

    <Fact>
    Public Sub AutoAllocForTheActiveLineOrEveryLine()
        ioHost.OpenDocument("matr.xml", "38", "B001 W01 10", "B001 W01 4")
        ioHost.Run("dblclick 38 BinAlloc 2", "combo AutoAlloc 1")
        Assert.Equal({"0", "4"}, ioHost.Column("Mtx_10", "TotalCreat"))
        Assert.DoesNotContain("分配完成", ioHost.Run("answer 2", "combo AutoAlloc 2"))
        Assert.Equal({"0", "4"}, ioHost.Column("Mtx_10", "TotalCreat"))
        Dim lsOut As String = ioHost.Run("answer 1", "combo AutoAlloc 2")
        Assert.Contains("部分行已分配库位，批量分配库位会删除已分配信息，是否继续？", lsOut)
        Assert.Contains("分配完成", lsOut)
        ' Answering 1 deletes the existing allocation and fills both lines, 10 and 4.
        Assert.Equal({"10", "4"}, ioHost.Column("Mtx_10", "TotalCreat"))
    End Sub

    <Fact>
    Public Sub OkForTheFirstLineKeepsTheOtherLinesOnce()
        ioHost.OpenDocument("recp.xml", "38", "B001 W01 10", "B001 W01 4")
        ioHost.Run("dblclick 38 BinAlloc 1", "combo AutoAlloc 2", "click 1")
        ioHost.OpenPicker("B3S034", "recp.xml", B3070.B3_FormOpType.Update)
        ioHost.Run("click 1")
        Assert.Equal({"2,4", "1,10"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_Quantity"))
    End Sub

    <Fact>
    Public Sub AutoAllocNeedsLines()
        ioHost.OpenDocument("recp.xml", "38", "B001 W01 0")
        ' The only line has quantity 0, so Mtx_10 has no rows.
        ioHost.Run("dblclick 38 BinAlloc 1")
        ' Option 1 (active line) and option 2 (every line) each fail with their own message.
        Assert.Contains("没有选中行", ioHost.Run("combo AutoAlloc 1"))
        Assert.Contains("单据行为空", ioHost.Run("combo AutoAlloc 2"))
    End Sub

    <Fact>
    Public Sub ChosenBinsAndQuantitiesReachTheDocument()
        ioHost.OpenDocument("recp.xml", "38", "B001 W01 10")
        ' Choosing bin W01-A-02 and entering 6 sets the line's created total to 6. An empty row is
        ' added for the rest.
        ioHost.Run("mode ok", "dblclick 38 BinAlloc 1", "cfl Mtx_20 BinCode 1 W01-A-02", "cell Mtx_20 Quantity 1 6")
        Assert.Equal({"6"}, ioHost.Column("Mtx_10", "TotalCreat"))
        Assert.Equal({"W01-A-02", ""}, ioHost.Column("Mtx_20", "BinCode"))
        ioHost.Run("cfl Mtx_20 BinCode 2 W01-B-01", "click 1")
        ' The second chosen bin receives the remaining 10-6=4. Both rows carry the bin entry and
        ' code from the chooser.
        Assert.Equal({"1,102,W01-A-02,6", "1,103,W01-B-01,4"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_BinEntry", "U_BinCode", "U_Quantity"))
        Assert.Equal({"10"}, ioHost.Column("38", "BinAlloc"))
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, ioHost.Form.Mode)
    End Sub

    <Fact>
    Public Sub QuantitiesOutsideTheLineAreRejected()
        ioHost.OpenDocument("recp.xml", "38", "B001 W01 10")
        ioHost.Run("dblclick 38 BinAlloc 1", "cfl Mtx_20 BinCode 1 W01-A-02")
        ' 0 and 11 (above the open 10) are refused, and the row keeps 10.
        Assert.Contains("库位数量必须大于0", ioHost.Run("cell Mtx_20 Quantity 1 0"))
        Assert.Contains("分配数量不能大于未清数量", ioHost.Run("cell Mtx_20 Quantity 1 11"))
        Assert.Equal("10", ioHost.Column("Mtx_20", "Quantity")(0))
    End Sub
End Class
