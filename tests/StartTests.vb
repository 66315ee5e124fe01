Imports _0_ГЛР_DORRERA_24

Public Class StartTests
    <Fact>
    Public Sub MainWindowLoadsWithTitleAndLists()
        ' Fresh without confirming, so the window opens with no organisation chosen.
        Fresh()
        Dim main = StartMain()
        Assert.Equal("13-ГЛР_1.5 - Главная", main.Text)
        Assert.True(main.cmbox_СубъектРФ.Items.Count >= 2)
        Assert.True(main.cmbox_ПериодОтчета.Items.Count > 0)
        ' A first start shows no message box.
        Assert.Empty(Messages)
    End Sub
End Class
