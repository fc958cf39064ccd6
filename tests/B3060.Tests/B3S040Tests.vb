Imports Xunit

Public Class B3S040Tests
    Private ReadOnly ioHost As New TestHost()

    <Fact>
    Public Sub NewDocumentTakesTheBranchOfTheWindowTitle()
        ' The branch name in the window title selects branch 2 for a new document. The combo still
        ' lists both enabled branches.
        ioHost.Run("title 库存管理 - 分支 上海店", "open B3DOC")
        Dim loCombo As boUIExt.ComboBox = CType(ioHost.Form.Items.Item("BPLId").Specific, boUIExt.ComboBox)
        Assert.Equal({"1", "2"}, loCombo.ValidValues.Select(Function(v) v.Value))
        Assert.Equal({"2"}, ioHost.Records("@B3DOC", "U_BPLId"))
        ' Once the document is in OK mode, the branch combo is locked.
        ioHost.Run("combo BPLId 1", "mode ok")
        Assert.False(loCombo.Item.Enabled)
        ' Going back to add mode restores branch 2 from the title, even though 1 was chosen
        ' before, and unlocks the combo.
        ioHost.Run("mode add")
        Assert.Equal({"2"}, ioHost.Records("@B3DOC", "U_BPLId"))
        Assert.True(loCombo.Item.Enabled)
    End Sub

    <Fact>
    Public Sub SingleBranchCompanyHidesTheBranch()
        ' Turning off multiple branches in OADM hides both the branch label and the combo.
        boUIExt.Database.Execute("update oadm set mltpbrnchs = 'N'")
        ioHost.Run("title 库存管理 - 分支 上海店", "open B3DOC")
        Assert.False(ioHost.Form.Items.Item("LBPLId").Visible)
        Assert.False(ioHost.Form.Items.Item("BPLId").Visible)
    End Sub

    <Fact>
    Public Sub TitleWithoutAnEnabledBranchIsReported()
        ' When no enabled branch matches the title, a missing-default-branch message is reported
        ' and U_BPLId stays 0.
        Dim lsOut As String = ioHost.Run("title 库存管理 - Branch 北京店", "open B3DOC")
        Assert.Contains("未选择默认分支！", lsOut)
        Assert.Equal({"0"}, ioHost.Records("@B3DOC", "U_BPLId"))
    End Sub
End Class
