Imports Xunit

Public Class B3S032Tests
    Private ReadOnly ioHost As New TestHost()

    <Fact>
    Public Sub OpensOnTheLineOfAReceipt()
        ' recp.xml opens the batch-creation form B3S032. Each line's open quantity starts at the
        ' full line quantity, 10 and 4.
        ioHost.OpenDocument("recp.xml", "38", "A001 W01 10", "C001 W01 4")
        Assert.Contains("form B3S032 (B3S032) opened, modal", ioHost.Run("ctrltab 38 Quantity 2"))
        Assert.Equal({"1", "2"}, ioHost.Column("Mtx_10", "ItemLine"))
        Assert.Equal({"10", "4"}, ioHost.Column("Mtx_10", "OpenQty"))
        Assert.Equal(2, ioHost.Matrix("Mtx_10").ActiveRow)
        ' The batch matrix starts with one empty row, ready for a batch number to be typed.
        Assert.Equal({""}, ioHost.Column("Mtx_20", "DistNumber"))
    End Sub

    <Fact>
    Public Sub ReturnsOpenTheBatchPickerWhoseCreateBtchOpensTheCreation()
        ' With newbtch.xml, the batch picker shows CreateBtch, and that button opens B3S032 as a
        ' child of the picker.
        ioHost.OpenDocument("newbtch.xml", "38", "A001 W01 5")
        Assert.Contains("form B3S031 (B3S031) opened, modal", ioHost.Run("dblclick 38 Quantity 1"))
        Assert.True(ioHost.Form.Items.Item("CreateBtch").Visible)
        ioHost.Run("cell Mtx_20 SelectQty 2 2", "click Select")
        Assert.Contains("form B3S032 (B3S032) opened, modal", ioHost.Run("click CreateBtch"))
        Assert.Equal("B3S031", ioHost.Form.Father.TypeEx)
        ' Line quantity 5 less the 2 already picked from A-01 leaves 3 open for batches to be
        ' created.
        Assert.Equal({"3"}, ioHost.Column("Mtx_10", "OpenQty"))
        ioHost.Run("cell Mtx_20 DistNumber 2 R-001", "click 1")
        Assert.Equal({"A-01", "R-001"}, ioHost.Column("Mtx_30", "DistNumber"))
        ' The typed batch R-001 comes back into the picks with the open 3, but with no bins (0).
        ' A-01 keeps its 2.
        Assert.Equal({"2", "3"}, ioHost.Column("Mtx_30", "SelectQty"))
        Assert.Equal({"2", "0"}, ioHost.Column("Mtx_30", "BinAlloc"))
    End Sub

    <Fact>
    Public Sub TypedBatchesTakeTheOpenQuantityPerLine()
        ioHost.OpenDocument("recp.xml", "38", "A001 W01 10", "C001 W01 4")
        ' Typing a batch number gives that row the whole open quantity of 10.
        ioHost.Run("dblclick 38 Quantity 1", "cell Mtx_20 DistNumber 1 N-001")
        Assert.Equal({"10"}, ioHost.Column("Mtx_20", "Quantity"))
        ioHost.Run("cell Mtx_20 Quantity 1 6")
        ' Lowering the row to 6 leaves 4 open, and an empty row is added for it.
        Assert.Equal({"N-001", ""}, ioHost.Column("Mtx_20", "DistNumber"))
        ioHost.Run("cell Mtx_20 Quantity 2 1", "cell Mtx_20 DistNumber 2 N-002")
        ' Created total 6+1=7, open 10-7=3, and TotalObj 2 for the two batches.
        Assert.Equal({"7", "3", "2"}, {ioHost.Column("Mtx_10", "TotalCreat")(0), ioHost.Column("Mtx_10", "OpenQty")(0), ioHost.Column("Mtx_10", "TotalObj")(0)})
        ' Each line keeps its own batch rows when the active line changes.
        ioHost.Run("row Mtx_10 2", "cell Mtx_20 DistNumber 1 N-101", "row Mtx_10 1")
        Assert.Equal({"N-001", "N-002", ""}, ioHost.Column("Mtx_20", "DistNumber"))
        ioHost.Run("row Mtx_10 2")
        Assert.Equal({"N-101"}, ioHost.Column("Mtx_20", "DistNumber"))
    End Sub

    <Fact>
    Public Sub QuantitiesOutsideTheLineAreRejected()
        ioHost.OpenDocument("recp.xml", "38", "A001 W01 10")
        ioHost.Run("dblclick 38 Quantity 1", "cell Mtx_20 DistNumber 1 N-001")
        ' Both 0 and 11 (above the open 10) are refused, and the row keeps 10.
        Assert.Contains("批次数量必须大于0", ioHost.Run("cell Mtx_20 Quantity 1 0"))
        Assert.Contains("分配数量不能大于未清数量", ioHost.Run("cell Mtx_20 Quantity 1 11"))
        Assert.Equal({"10"}, ioHost.Column("Mtx_20", "Quantity"))
    End Sub

    <Fact>
    Public Sub AutoCreateMakesBatchesWithBins()
        ioHost.OpenDocument("recp.xml", "38", "A001 W01 10", "C001 W01 4")
        ioHost.Run("dblclick 38 Quantity 1", "cell Mtx_20 DistNumber 1 N-001")
        ' AutoCreate asks before it deletes batches that were already created. Answering 2
        ' cancels, and N-001 stays.
        Assert.Contains("自动创建批次会删除已创建批次，是否继续？", ioHost.Run("answer 2", "click AutoCreate"))
        Assert.Equal({"N-001"}, ioHost.Column("Mtx_20", "DistNumber"))
        ' With a batch count of 2 and the answer 1, the 10 is split into two batches of 5. They
        ' are named from today's date plus -001 and -002, and each gets bins for its full 5.
        ioHost.Run("cell Mtx_10 BatchCount 1 2", "answer 1", "click AutoCreate")
        Dim lsToday As String = Date.Today.ToString("yyyyMMdd")
        Assert.Equal({lsToday & "-001", lsToday & "-002"}, ioHost.Column("Mtx_20", "DistNumber"))
        Assert.Equal({"5", "5"}, ioHost.Column("Mtx_20", "BinAlloc"))
        ' Deleting the second batch row directly drops the created total to 5, and the open
        ' quantity rises back to 5.
        ioHost.Matrix("Mtx_20").DeleteRow(2)
        Assert.Equal({"5", "5"}, {ioHost.Column("Mtx_10", "OpenQty")(0), ioHost.Column("Mtx_10", "TotalCreat")(0)})
        Dim loBins As boUIExt.DataTable = ioHost.Form.DataSources.DataTables.Item("BinResult")
        ' The BinResult data table keeps only the bin rows of the remaining batch -001.
        Assert.Equal({"1," & lsToday & "-001", "2," & lsToday & "-001"}, Enumerable.Range(0, loBins.Rows.Count).Select(Function(r) loBins.GetValue("ItemLine", r).ToString() & "," & loBins.GetValue("DistNumber", r).ToString()))
    End Sub

    <Fact>
    Public Sub BinAllocOfABatchOpensTheBinAssignment()
        ioHost.OpenDocument("recp.xml", "38", "A001 W01 10")
        ioHost.Run("dblclick 38 Quantity 1", "cell Mtx_20 DistNumber 1 N-001")
        ' Double-clicking a batch's BinAlloc opens B3S034 with that batch as its single line.
        Assert.Contains("form B3S034 (B3S034) opened, modal", ioHost.Run("dblclick Mtx_20 BinAlloc 1"))
        Assert.Equal({"N-001"}, ioHost.Column("Mtx_10", "DistNumber"))
        ' AutoAlloc option 1 followed by OK fills the batch's 10 into bins, and the total shows
        ' back on the batch row.
        ioHost.Run("combo AutoAlloc 1", "click 1")
        Assert.Equal("B3S032", ioHost.Form.TypeEx)
        Assert.Equal({"10"}, ioHost.Column("Mtx_20", "BinAlloc"))
    End Sub

    <Fact>
    Public Sub OkWritesTheBatchesIntoTheDocument()
        ioHost.OpenDocument("recp.xml", "38", "A001 W01 10")
        ' The document date set beforehand is expected to become U_InDate on each created batch.
        ioHost.Run("set DocDate 20261201", "mode ok", "dblclick 38 Quantity 1", "cell Mtx_10 BatchCount 1 2", "click AutoCreate", "click 1")
        Dim lsToday As String = Date.Today.ToString("yyyyMMdd")
        Assert.Equal({"1," & lsToday & "-001,5,20261201", "1," & lsToday & "-002,5,20261201"}, ioHost.Records("@B3DOC2", "U_ItemLine", "U_DistNumber", "U_Quantity", "U_InDate"))
        ' Both batches of 5 are binned to bin entry 103.
        Assert.Equal({"1,103,5", "1,103,5"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_BinEntry", "U_Quantity"))
        Assert.Equal({"10"}, ioHost.Column("38", "BinAlloc"))
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, ioHost.Form.Mode)
    End Sub
End Class
