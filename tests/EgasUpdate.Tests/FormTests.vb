<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs of Form1, shown on screen as the program shows it, its buttons clicked.
Public Class FormTests

    <Fact>
    Public Sub ExitClosesTheWindow()
        Dim form As New Form1
        form.Show()
        Application.DoEvents()
        Assert.True(form.Visible)
        CType(form.Controls("Button2"), Button).PerformClick()
        Application.DoEvents()
        Assert.True(form.IsDisposed)
    End Sub
End Class
