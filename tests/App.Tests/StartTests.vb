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
        End Try
        Assert.Contains("试用期已于 2022.12.31 结束", oOut.ToString())
    End Sub
End Class
