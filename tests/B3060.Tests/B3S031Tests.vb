Imports Xunit

Public Class B3S031Tests
    Private ReadOnly ioHost As New TestHost()

    <Fact>
    Public Sub OpensOnTheLineWithTheBatchesInStock()
        ' The line-2 row is W02, and for it the picker lists only A-01. Its batch list is
        ' therefore built from that line's item and warehouse.
        ioHost.OpenDocument("matr.xml", "38", "A001 W01 10", "A001 W02 3")
        Assert.Contains("form B3S031 (B3S031) opened, modal", ioHost.Run("ctrltab 38 Quantity 2"))
        Assert.Equal({"1", "2"}, ioHost.Column("Mtx_10", "ItemLine"))
        Assert.Equal(2, ioHost.Matrix("Mtx_10").ActiveRow)
        Assert.Equal({"A-01"}, ioHost.Column("Mtx_20", "DistNumber"))
        ioHost.Run("click 1", "dblclick 38 Quantity 1")
        Assert.Equal({"A-02", "A-01", "A-03"}, ioHost.Column("Mtx_20", "DistNumber"))
        Assert.Equal({"6", "8", "5"}, ioHost.Column("Mtx_20", "OnHand"))
        ' A-02 shows 2 units already allocated, which the quantity test below reports as held by
        ' another sales order.
        Assert.Equal({"2", "0", "0"}, ioHost.Column("Mtx_20", "AllocQty"))
        Assert.Equal({"蓝", "红", "绿"}, ioHost.Column("Mtx_20", "U_F0"))
        ' The batch's user field U_F0 is shown in Mtx_20. It is also the only user column carried
        ' into the picks matrix Mtx_30.
        Assert.Equal({"U_F0"}, ioHost.Matrix("Mtx_30").Columns.Select(Function(c) c.UniqueID).Where(Function(c) c.StartsWith("U_")))
    End Sub

    <Fact>
    Public Sub SelectUnselectAndAutoSelectKeepEachLinesPicks()
        ioHost.OpenDocument("matr.xml", "38", "A001 W01 10", "A001 W01 3")
        ' Manual picks of A-03 3 and A-02 2 come before AutoSelect. The assertion shows that
        ' AutoSelect replaced them with a fresh allocation of 10: A-02 4 + A-01 6.
        ioHost.Run("dblclick 38 Quantity 1", "cell Mtx_20 SelectQty 3 3", "click Select", "cell Mtx_20 SelectQty 2 2", "click Select", "click AutoSelect")
        Assert.Equal({"A-02,4", "A-01,6"}, Picks())
        ioHost.Run("row Mtx_10 2")
        Assert.Equal({"2", "2", "5"}, ioHost.Column("Mtx_20", "OpenQty"))
        ioHost.Run("cell Mtx_20 SelectQty 3 5", "click Select")
        Assert.Equal({"A-03,3"}, Picks())
        Assert.Equal({"2", "2", "2"}, ioHost.Column("Mtx_20", "OpenQty"))
        Assert.Equal({"0", "0"}, ioHost.Column("Mtx_10", "OpenQty"))
        ioHost.Run("row Mtx_30 1", "click UnSelect")
        Assert.Empty(Picks())
        Assert.Equal({"2", "2", "5"}, ioHost.Column("Mtx_20", "OpenQty"))
        ioHost.Run("click AutoSelect")
        Assert.Equal({"A-01,2", "A-03,1"}, Picks())
        ioHost.Run("row Mtx_10 1")
        Assert.Equal({"A-02,4", "A-01,6"}, Picks())
    End Sub

    ''' <summary>
    ''' Pairs batch and quantity from Mtx_30 row by row into strings such as "A-02,4".
    ''' </summary>
    Private Function Picks() As String()
        Return ioHost.Column("Mtx_30", "DistNumber").Zip(ioHost.Column("Mtx_30", "SelectQty"), Function(d, q) d & "," & q).ToArray()
    End Function

    <Fact>
    Public Sub PicksOfNoQuantityAreDropped()
        ioHost.OpenDocument("matr.xml", "38", "A001 W01 10")
        ' One seeded pick has quantity 0. After the picker is opened and confirmed, only the pick
        ' with quantity 4 survives.
        ioHost.SetRecords("@B3DOC2", "U_ItemLine,U_DistNumber,U_Quantity,U_ObjType,U_ItemCode,U_ItemVer,U_WhsCode", "1,A-01,0,Batch,A001,0,W01", "1,A-02,4,Batch,A001,0,W01")
        ioHost.Run("dblclick 38 Quantity 1", "click 1")
        Assert.Equal({"1,A-02,4"}, ioHost.Records("@B3DOC2", "U_ItemLine", "U_DistNumber", "U_Quantity"))
    End Sub

    <Fact>
    Public Sub FindSelectsTheNextMatchingBatch()
        ioHost.OpenDocument("matr.xml", "38", "A001 W01 10")
        ' Each Enter in Find moves the selection to the next batch that matches the text. "A-0"
        ' first selects row 1, then row 2. "03" selects row 3, A-03.
        ioHost.Run("dblclick 38 Quantity 1", "set Find A-0", "enter Find")
        Assert.True(ioHost.Matrix("Mtx_20").IsRowSelected(1))
        ioHost.Run("enter Find")
        Assert.True(ioHost.Matrix("Mtx_20").IsRowSelected(2))
        ioHost.Run("set Find 03", "enter Find")
        Assert.True(ioHost.Matrix("Mtx_20").IsRowSelected(3))
    End Sub

    <Fact>
    Public Sub QuantitiesAreCheckedAndFollowTheSecondUnit()
        ioHost.OpenDocument("matr.xml", "38", "A001 W01 10")
        ioHost.Run("dblclick 38 Quantity 1")
        ' A request of 9 is refused because A-01 has only 8 on hand.
        Assert.Contains("批次 A-01 分配数量不能大于可用数量！", ioHost.Run("cell Mtx_20 SelectQty 2 9"))
        ' A-02 has 6 on hand with 2 held elsewhere, so 5 is refused while 4 would fit. Refused
        ' entries leave SelectQty at 0.
        Assert.Contains("批次 A-02 中有 2 已经被另一个销售订单占用，不能分配！", ioHost.Run("cell Mtx_20 SelectQty 1 5"))
        Assert.Equal({"0", "0", "0"}, ioHost.Column("Mtx_20", "SelectQty"))
        ' Both conversions show a ratio of 2 to 1 between the quantities: 3 becomes 1.5 in the
        ' second unit, and 2 in the second unit becomes 4.
        ioHost.Run("cell Mtx_20 SelectQty 1 3")
        Assert.Equal("1.5", ioHost.Column("Mtx_20", "SelectQty2")(0))
        ioHost.Run("cell Mtx_20 SelectQty2 2 2")
        Assert.Equal("4", ioHost.Column("Mtx_20", "SelectQty")(1))
    End Sub

    <Fact>
    Public Sub PickedBatchesGetBinsThatTheBinPickerEdits()
        ioHost.OpenDocument("matr.xml", "38", "A001 W01 10")
        ' Picking 7 of A-01 fills its bin allocation of 7 at once. The bin picker then shows that
        ' 7 split 5 and 2 over two bins.
        ioHost.Run("dblclick 38 Quantity 1", "cell Mtx_20 SelectQty 2 7", "click Select")
        Assert.Equal({"7"}, ioHost.Column("Mtx_30", "BinAlloc"))
        Assert.Contains("form B3S033 (B3S033) opened, modal", ioHost.Run("dblclick Mtx_30 BinAlloc 1"))
        Assert.Equal({"5", "2"}, ioHost.Column("Mtx_30", "SelectQty"))
        ' Removing the second bin and confirming returns to B3S031 with the batch's bin total
        ' reduced to 5.
        ioHost.Run("row Mtx_30 2", "click UnSelect", "click 1")
        Assert.Equal("B3S031", ioHost.Form.TypeEx)
        Assert.Equal({"5"}, ioHost.Column("Mtx_30", "BinAlloc"))
    End Sub

    <Fact>
    Public Sub OkWritesBatchesAndBinsIntoTheDocument()
        ioHost.OpenDocument("matr.xml", "38", "A001 W01 10", "A001 W01 3")
        ' In OK mode, AutoSelect runs for each line and the result is then confirmed.
        ioHost.Run("mode ok", "dblclick 38 Quantity 1", "click AutoSelect", "row Mtx_10 2", "click AutoSelect", "click 1")
        ' Each batch's U_F0 value lands in U_M1_Color.
        Assert.Equal({"1,A-02,4,蓝", "1,A-01,6,红", "2,A-01,2,红", "2,A-03,1,绿"}, ioHost.Records("@B3DOC2", "U_ItemLine", "U_DistNumber", "U_Quantity", "U_M1_Color"))
        Assert.Equal({"1,A-02,4", "1,A-01,5", "1,A-01,1", "2,A-01,2", "2,A-03,1"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_DistNumber", "U_Quantity"))
        Assert.Equal({"10", "3"}, ioHost.Column("38", "BinAlloc"))
        ' Writing the picks switches the document from OK to update mode.
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, ioHost.Form.Mode)
        ioHost.Run("dblclick 38 Quantity 2")
        Assert.Equal({"A-01,2", "A-03,1"}, Picks())
    End Sub

    <Fact>
    Public Sub SaveCheckOpensThePickerOnALineShortOfBatches()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 2", "A001 W01 3")
        Dim lsOut As String = ioHost.Run("click 1")
        Assert.Contains("status warning: 行1 物料B001：已分配库位数量0小于行数量2", lsOut)
        ioHost.Run("click AutoSelect", "click 1")
        lsOut = ioHost.Run("click 1")
        Assert.Contains("status warning: 行2 物料A001：已选批次数量0小于行数量3", lsOut)
        Assert.Equal("B3S031", ioHost.Form.TypeEx)
        Assert.Equal(2, ioHost.Matrix("Mtx_10").ActiveRow)
    End Sub
End Class
