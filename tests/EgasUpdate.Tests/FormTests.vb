<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs of Form1, shown on screen as the program shows it, its fields filled and its buttons clicked.
Public Class FormTests

    <Fact>
    Public Sub ExitClosesTheWindow()
        ' An empty folder and address are enough here, since only Button2 is clicked, and a shown
        ' form that has been closed is disposed, which the last assertion checks.
        Dim form As Form1 = ShowForm("", "")
        Assert.True(form.Visible)
        Click(form, "Button2")
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ErrorsShowInTheStatusBox()
        ' The folder is a fresh GUID path under the temp folder that does not exist yet, and the
        ' port comes from FreePort with nothing started on it, so Button1 first fails on the
        ' missing folder and then, once the folder exists, gets a status starting with $ERROR$.
        Dim form As Form1 = ShowForm(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()), "http://127.0.0.1:" & FreePort())
        Click(form, "Button3")
        Assert.Equal("Nothing to write. Check for Update first!", Status(form))
        Click(form, "Button1")
        Assert.Equal(form.Controls("TextBox1").Text & " not found or you have no permissions", Status(form))
        Directory.CreateDirectory(form.Controls("TextBox1").Text)
        Click(form, "Button1")
        Assert.StartsWith("$ERROR$", Status(form))
        Directory.Delete(form.Controls("TextBox1").Text)
        form.Close()
    End Sub

    Friend Shared Function ShowForm(ByVal webFolder As String, ByVal serverUrl As String) As Form1
        Dim form As New Form1
        form.Show()
        form.Controls("TextBox1").Text = webFolder
        form.Controls("TextBox2").Text = serverUrl
        ' DoEvents lets the newly shown form handle its pending messages before the test reads or
        ' clicks it.
        Application.DoEvents()
        Return form
    End Function

    Friend Shared Sub Click(ByVal form As Form1, ByVal button As String)
        CType(form.Controls(button), Button).PerformClick()
        Application.DoEvents()
    End Sub

    Friend Shared Function Status(ByVal form As Form1) As String
        ' TrimEnd lets tests compare the status without regard to trailing line breaks or spaces.
        Return form.Controls("StatusBox").Text.TrimEnd()
    End Function

    Friend Shared Function FreePort() As Integer
        ' Port 0 asks the system for any free loopback port; the probe is stopped again so the
        ' caller can use that port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function
End Class
