''' <summary>
''' Tests the entry point and menu routing. The first test runs Start.Main with console output
''' captured, and restores the console and the test client's global state in Finally, then checks
''' the trial-ended message. The second opens MPS_TEAM twice and checks that each form gets its own
''' numbered UID and its own MPS_TEAM instance in Start.FormClasses, that the form's events reach
''' that instance, and that closing the form drops its entry.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub TrialEndedStopsTheStart()
        Dim oOut As New IO.StringWriter
        Dim oOld As IO.TextWriter = Console.Out
        Console.SetOut(oOut)
        Try
            Start.Main(New String() {"0030002C0030002C00530041005000420044005F"})
        Finally
            Console.SetOut(oOld)
            'Main 连接的是另一个客户端：恢复测试客户端的全局状态
            SboApplication = App()
            sSysUserName = App().Company.UserName
        End Try
        Assert.Contains("试用期已于 2022.12.31 结束", oOut.ToString())
    End Sub

    <Fact>
    Public Sub MenuClickOpensTheScreenOfItsClassAndRoutesItsEvents()
        Dim oFirst As SAPbouiCOM.Form = OpenScreen("MPS_TEAM")
        Dim oSecond As SAPbouiCOM.Form = OpenScreen("MPS_TEAM")
        Assert.Equal("MPS_TEAM", oFirst.TypeEx)
        Assert.Matches("^MPS_TEAM_\d+$", oFirst.UniqueID)
        ' Two openings of the same screen must never share a UID, or their entries in
        ' Start.FormClasses would collide.
        Assert.NotEqual(oFirst.UniqueID, oSecond.UniqueID)
        Assert.IsType(Of MPS_TEAM)(ClassOf(oFirst.UniqueID))
        Assert.NotSame(ClassOf(oFirst.UniqueID), ClassOf(oSecond.UniqueID))
        '权限检查需要公司数据库：失败报告在状态栏
        Assert.Equal("OleDb is not implemented.", StatusBarText())
        '窗体的事件到达其类：空班组名称被拒绝
        Assert.False(App().ClickItem(oFirst.UniqueID, "1"))
        Assert.Equal("班组名称不能为空!", StatusBarText())
        App().CloseForm(oFirst.UniqueID)
        Assert.False(Start.FormClasses.ContainsKey(oFirst.UniqueID))
    End Sub
End Class
