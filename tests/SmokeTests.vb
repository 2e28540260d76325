Public Class SmokeTests
    <Test>
    Public Sub Placeholder()
        Assert.That(ShiftManager.CreateDefaultManager(New TimeSpan(6, 0, 0), New TimeSpan(14, 0, 0), New TimeSpan(22, 0, 0)).ShiftAt(New DateTime(2026, 1, 1, 7, 0, 0)), [Is].EqualTo(1))
    End Sub
End Class
