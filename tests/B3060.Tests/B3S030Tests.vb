Imports boUIExt
Imports Xunit

Public Class B3S030Tests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so each test starts from its own
    ''' TestHost and no host state carries over between tests.
    ''' </summary>
    Private ReadOnly ioHost As New TestHost()

    ''' <summary>
    ''' Each call reads and deserializes the XML from the "reg" folder under the example directory
    ''' again. Callers can therefore alter the returned registration to build a broken variant
    ''' without touching the others.
    ''' </summary>
    Private Function Registration(ByVal lsFile As String) As B3070.ItemLocation
        Return Ti.Utils.XmlUtils.Deserialize(Of B3070.ItemLocation)(IO.File.ReadAllText(IO.Path.Combine(ioHost.ExampleDir, "reg", lsFile)))
    End Function

    <Fact>
    Public Sub RegistrationIsKeptPerKeyAndTheLastOneCounts()
        ' The arguments are a registration file (none here), the matrix uid 38, and one "item
        ' warehouse quantity" string for each document line.
        ioHost.OpenDocument("", "38", "A001 W01 3")
        ioHost.Form.InvokeMethod("B3_RegForBatchOrBin", Registration("sn.xml"))
        ioHost.Run("invoke B3_AutoAllocBatchAndBin")
        Assert.Equal({"1,A-02,3"}, ioHost.Records("@B3DOC2", "U_ItemLine", "U_DistNumber", "U_Quantity"))
        ioHost.Run("invoke B3_RegForBatchOrBin @reg/matr.xml", "cell 38 Quantity 1 5", "invoke B3_AutoAllocBatchAndBin")
        Assert.Equal({"1,A-02,3"}, ioHost.Records("@B3DOC2", "U_ItemLine", "U_DistNumber", "U_Quantity"))
    End Sub

    <Fact>
    Public Sub WrongRegistrationsAreRefused()
        ' No registration file is passed here, so the first auto-allocation must fail with the
        ' not-registered error.
        ioHost.OpenDocument("", "38")
        Assert.Contains("error: 当前窗口未注册批次库位信息，不能执行自动分配!", ioHost.Run("invoke B3_AutoAllocBatchAndBin"))
        ' Two calls get the same parameter error: a call with no argument, and a call whose XML is
        ' not a registration.
        Assert.Contains("error: Invoke Method：RegForBatchOrBin, 参数错误!", ioHost.Run("invoke B3_RegForBatchOrBin"))
        Assert.Contains("error: Invoke Method：RegForBatchOrBin, 参数错误!", ioHost.Run("invoke B3_RegForBatchOrBin <Nothing/>"))
        Dim loOther As B3070.ItemLocation = Registration("sn.xml")
        loOther.FatherFormUid = "169"
        Dim loWithoutBins As B3070.ItemLocation = Registration("sn.xml")
        loWithoutBins.BinLocation = Nothing
        Dim loWrongColumn As B3070.ItemLocation = Registration("sn.xml")
        loWrongColumn.QuantityColUid = "Qty"
        ' Each variant breaks one thing: the father form uid, a missing bin location, or an
        ' unknown quantity column. Each is invoked directly, so the refusal shows up as a thrown
        ' exception whose message starts with the method prefix.
        For Each loWrong In {loOther, loWithoutBins, loWrongColumn}
            Assert.StartsWith("Invoke Method：RegForBatchOrBin, ", Assert.ThrowsAny(Of Exception)(Sub() ioHost.Form.InvokeMethod("B3_RegForBatchOrBin", loWrong)).Message)
        Next
        ' None of the refused registrations counted, so the form still reports itself as
        ' unregistered.
        Assert.Contains("error: 当前窗口未注册批次库位信息", ioHost.Run("invoke B3_AutoAllocBatchAndBin"))
        ioHost.Run("invoke B3_RegForBatchOrBin @reg/sn.xml")
        ' Once sn.xml is registered, an unknown key "X" gets one message. Button uid "2" under the
        ' valid key "DOC" gets a different one.
        Assert.Equal("Invoke Method：B3_ModifyCheckButtonUid, RegKey未注册!", Assert.ThrowsAny(Of Exception)(Sub() ioHost.Form.InvokeMethod("B3_ModifyCheckButtonUid", "X", "1")).Message)
        Assert.Equal("Invoke Method：B3_ModifyCheckButtonUid, CheckButtonUid不存在!", Assert.ThrowsAny(Of Exception)(Sub() ioHost.Form.InvokeMethod("B3_ModifyCheckButtonUid", "DOC", "2")).Message)
    End Sub

    ''' <summary>
    ''' A bare document has no registration to answer the save checks. Clicking button 1 must still
    ''' add the document without any error output.
    ''' </summary>
    <Fact>
    Public Sub DocumentThatAnswersNothingIsSavedUnchecked()
        ioHost.OpenBareDocument("sn.xml", "B001 W01 5")
        Dim lsOut As String = ioHost.Run("click 1")
        Assert.DoesNotContain("error", lsOut)
        Assert.Contains("document added", lsOut)
    End Sub

    <Fact>
    Public Sub RefreshShowsTheBinsOfEachLine()
        ioHost.OpenDocument("sn.xml", "38", "B001 W01 8", "B001 W01 5")
        ioHost.SetRecords("@B3DOC3", "U_ItemLine,U_Quantity,U_ItemCode,U_ItemVer,U_WhsCode", "1,6,B001,0,W01", "1,1,B001,0,W01", "2,4,B001,0,W01")
        ioHost.Run("invoke B3_RefreshBinAlloc DOC")
        ' The refresh writes 7 and 4 to the matrix column and to @B3DOC1, and the column footer
        ' sum is 7+4=11.
        Assert.Equal({"7", "4"}, ioHost.Column("38", "BinAlloc"))
        Assert.Equal({"7", "4"}, ioHost.Records("@B3DOC1", "U_BinAlloc"))
        Assert.Equal(11D, ioHost.Matrix("38").Columns.Item("BinAlloc").ColumnSetting.SumValue)
    End Sub

    <Fact>
    Public Sub RefreshWithoutKeyCoversTheDataTableLines()
        ' This registration works on a data-table matrix. Here the refresh is called with no key
        ' and still has to cover the data-table lines, 8+5=13.
        ioHost.OpenDocument("sn-dt.xml", "Mtx_DT", "B001 W01 8", "A001 W01 5")
        ioHost.Run("invoke B3_AutoAllocBatchAndBin", "invoke B3_RefreshBinAlloc")
        Assert.Equal({"8", "5"}, ioHost.Column("Mtx_DT", "BinAlloc"))
        Assert.Equal(13D, ioHost.Matrix("Mtx_DT").Columns.Item("BinAlloc").ColumnSetting.SumValue)
    End Sub

    <Fact>
    Public Sub AutoAllocationTakesBatchesAndBinsInStock()
        ioHost.OpenDocument("sn.xml", "38", "A001 W01 5", "B001 W01 8")
        Assert.Contains("自动分配批次成功！", ioHost.Run("invoke B3_AutoAllocBatchAndBin"))
        Assert.Equal({"1,A-02,4,Batch", "1,A-01,1,Batch"}, ioHost.Records("@B3DOC2", "U_ItemLine", "U_DistNumber", "U_Quantity", "U_ObjType"))
        ' The A001 batches keep their bins (A-02 4 in bin 102, A-01 1 in bin 101). The B001
        ' quantity of 8 is split 6 in bin 101 and 2 in bin 103.
        Assert.Equal({"1,A-02,102,4", "1,A-01,101,1", "2,,101,6", "2,,103,2"}, ioHost.Records("@B3DOC3", "U_ItemLine", "U_DistNumber", "U_BinEntry", "U_Quantity"))
    End Sub

    <Fact>
    Public Sub LinesOfOneItemDrawOnOneStockEarlierLinesFirst()
        ioHost.OpenDocument("sn.xml", "38", "A001 W01 6", "A001 W01 8")
        ioHost.Run("invoke B3_AutoAllocBatchAndBin")
        Assert.Equal({"1,A-02,4", "1,A-01,2", "2,A-01,6", "2,A-03,2"}, ioHost.Records("@B3DOC2", "U_ItemLine", "U_DistNumber", "U_Quantity"))
    End Sub
End Class
