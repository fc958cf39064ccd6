Imports Xunit

Public Class B3S033Tests
    Private ReadOnly ioHost As New TestHost()

    <Fact>
    Public Sub OpensOnTheLineWithTheBinsOfItsWarehouse()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 10", "B001 W01 12")
        Assert.Contains("form B3S033 (B3S033) opened, modal", ioHost.Run("ctrltab 38 BinAlloc 2"))
        Assert.Equal({"1", "2"}, ioHost.Column("Mtx_10", "ItemLine"))
        Assert.Equal({"10", "12"}, ioHost.Column("Mtx_10", "OpenQty"))
        Assert.Equal(2, ioHost.Matrix("Mtx_10").ActiveRow)
        Assert.Equal({"W01-A-01", "W01-B-01"}, ioHost.Column("Mtx_20", "BinCode"))
        ioHost.Run("cell Mtx_20 SelectQty 1 5", "click Select", "click 1", "dblclick 38 BinAlloc 1")
        Assert.Equal({"1", "20"}, ioHost.Column("Mtx_20", "OpenQty"))
    End Sub

    <Fact>
    Public Sub OpensOnTheFirstLineWhenTheFathersLineIsNotListed()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 10", "B001 W01 12", "B001 W01 0")
        Assert.DoesNotContain("error", ioHost.Run("dblclick 38 BinAlloc 3"))
        Assert.Equal(1, ioHost.Matrix("Mtx_10").ActiveRow)
    End Sub

    <Fact>
    Public Sub SelectUnselectAndAutoSelectKeepEachLinesPicks()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 10", "B001 W01 12")
        ioHost.Run("dblclick 38 BinAlloc 1", "cell Mtx_20 SelectQty 1 4", "click Select")
        Assert.Equal({"W01-A-01"}, ioHost.Column("Mtx_30", "BinCode"))
        Assert.Equal({"2", "20"}, ioHost.Column("Mtx_20", "OpenQty"))
        Assert.Equal("6", ioHost.Column("Mtx_10", "OpenQty")(0))
        ioHost.Run("row Mtx_30 1", "click UnSelect")
        Assert.Empty(ioHost.Column("Mtx_30", "BinCode"))
        ' UnSelect gives the 4 back to both the bin and the line.
        Assert.Equal({"6", "20"}, ioHost.Column("Mtx_20", "OpenQty"))
        ioHost.Run("click AutoSelect")
        Assert.Equal({"6", "4"}, ioHost.Column("Mtx_30", "SelectQty"))
        ioHost.Run("row Mtx_10 2")
        Assert.Equal({"16"}, ioHost.Column("Mtx_20", "OpenQty"))
        ioHost.Run("click AutoSelect", "row Mtx_10 1")
        Assert.Equal({"6", "4"}, ioHost.Column("Mtx_30", "SelectQty"))
        Assert.Equal({"0", "0"}, ioHost.Column("Mtx_10", "OpenQty"))
    End Sub

    <Fact>
    Public Sub PicksOfNoQuantityAreDropped()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 10")
        ' Of the two seeded bin rows, only the one with a quantity (bin 103, 4) remains after the
        ' picker is confirmed.
        ioHost.SetRecords("@B3DOC3", "U_ItemLine,U_BinEntry,U_Quantity,U_ObjType,U_ItemCode,U_ItemVer,U_WhsCode", "1,101,0,None,B001,0,W01", "1,103,4,None,B001,0,W01")
        ioHost.Run("dblclick 38 BinAlloc 1", "click 1")
        Assert.Equal({"1,103,4"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_BinEntry", "U_Quantity"))
    End Sub

    <Fact>
    Public Sub QuantityAboveOpenIsRejected()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 10")
        ' 7 is above the 6 available in W01-A-01, so the entry is reset to 0.
        Assert.Contains("数量不能大于可用数量！", ioHost.Run("dblclick 38 BinAlloc 1", "cell Mtx_20 SelectQty 1 7"))
        Assert.Equal("0", ioHost.Column("Mtx_20", "SelectQty")(0))
    End Sub

    <Fact>
    Public Sub OkWritesThePicksBackIntoTheDocument()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 10", "B001 W01 12")
        ioHost.Run("mode ok", "dblclick 38 BinAlloc 2", "click AutoSelect", "click 1")
        Assert.Equal({"2,101,6,None,W01-A-01", "2,103,6,None,W01-B-01"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_BinEntry", "U_Quantity", "U_ObjType", "U_BinCode"))
        Assert.Equal({"0", "12"}, ioHost.Column("38", "BinAlloc"))
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, ioHost.Form.Mode)
        ioHost.Run("dblclick 38 BinAlloc 2")
        Assert.Equal({"6", "6"}, ioHost.Column("Mtx_30", "SelectQty"))
    End Sub

    <Fact>
    Public Sub OkForTheActiveLineKeepsTheOtherLinesOnce()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 3", "B001 W01 5")
        ioHost.Run("dblclick 38 BinAlloc 1", "click AutoSelect", "row Mtx_10 2", "click AutoSelect", "click 1", "row 38 2")
        ioHost.OpenPicker("B3S033", "sn.xml", B3070.B3_FormOpType.Add)
        ioHost.Run("click 1")
        Assert.Equal({"1,3", "2,3", "2,2"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_Quantity"))
    End Sub

    <Fact>
    Public Sub SaveCheckOpensThePickerOnAShortLine()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 3", "B001 W01 5")
        ioHost.Run("dblclick 38 BinAlloc 1", "click AutoSelect", "click 1")
        Dim lsOut As String = ioHost.Run("click 1")
        Assert.Contains("status warning: 行2 物料B001：已分配库位数量0小于行数量5", lsOut)
        Assert.DoesNotContain("document added", lsOut)
        Assert.Equal("B3S033", ioHost.Form.TypeEx)
        Assert.Equal(2, ioHost.Matrix("Mtx_10").ActiveRow)
        ' The save check also selects the short row in the document's own matrix 38.
        Assert.True(ioHost.Form.Father.Items.Item("38").Specific.IsRowSelected(2))
        ioHost.Run("click AutoSelect", "click 1")
        Assert.Contains("document added", ioHost.Run("click 1"))
    End Sub

    <Fact>
    Public Sub SaveCheckDropsBinsOfLinesThatAreGone()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 3", "B001 W01 5")
        ioHost.Run("dblclick 38 BinAlloc 1", "click AutoSelect", "row Mtx_10 2", "click AutoSelect", "click 1", "cell 38 Quantity 2 0")
        Assert.Contains("document added", ioHost.Run("click 1"))
        Assert.Equal({"1"}, ioHost.Records("@B3DOC3", "U_ItemLine"))
    End Sub

    <Fact>
    Public Sub SaveCheckWantsLineIdsFromOneWithoutRepeats()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 3", "B001 W01 5")
        ' LineNum values must be unique and start from 1. Both a duplicate 1 and a 0 stop the
        ' save, and the form stays in add mode.
        ioHost.Matrix("38").SetValue("LineNum", 2, "1")
        Assert.Contains("行号存在重复值！", ioHost.Run("click 1"))
        ioHost.Matrix("38").SetValue("LineNum", 2, "0")
        Assert.Contains("行号存在非法值, 行号必须从1开始！", ioHost.Run("click 1"))
        Assert.Equal(boUIExt.BoFormMode.fm_ADD_MODE, ioHost.Form.Mode)
    End Sub

    <Fact>
    Public Sub WarehouseWithoutBinsOpensNothing()
        ioHost.OpenDocument("sn.xml", "38", "B001 W02 3")
        ' W02 has no bins enabled. The picker is not opened, and the active form stays B3DOC.
        Assert.Contains("仓库W02 使用没有启用库位！", ioHost.Run("dblclick 38 BinAlloc 1"))
        Assert.Equal("B3DOC", ioHost.Form.TypeEx)
    End Sub

    <Fact>
    Public Sub WorksOnDocumentDataTables()
        ioHost.OpenDocument("sn-dt.xml", "Mtx_DT", "B001 W01 7")
        ioHost.Run("click 1", "cell Mtx_20 SelectQty 2 7", "click Select", "click 1")
        Assert.Equal({"7"}, ioHost.Column("Mtx_DT", "BinAlloc"))
        Dim loBins As boUIExt.DataTable = ioHost.Form.DataSources.DataTables.Item("DT_Bin")
        ' The pick is written to the DT_Bin data table as bin entry 103, W01-B-01.
        Assert.Equal("103", loBins.GetValue("U_BinEntry", 0).ToString())
        Assert.Contains("document added", ioHost.Run("click 1"))
    End Sub
End Class
