' Check for Update and Write to Local through Form1, against the EGAS server stand-in started on a free loopback port.
Public Class UpdateTests
    Implements IDisposable

    ''' <summary>
    ''' The time has whole seconds, so the server's trimming of sub-second ticks before it compares
    ''' times leaves it unchanged.
    ''' </summary>
    Private ReadOnly serverTime As New Date(2020, 5, 1, 10, 20, 30)
    Private ReadOnly serverFolder As String = NewFolder()
    Private ReadOnly webFolder As String = NewFolder()
    Private ReadOnly server As Process
    Private ReadOnly form As Form1

    Public Sub New()
        ' "new!" and "old!" have the same length of 4, so a.txt differs only by its one-day-older
        ' local time; same.txt matches in both length and time, and b.dat exists only on the
        ' server, so a check should list a.txt and b.dat.
        WriteFile(serverFolder, "a.txt", "new!", serverTime)
        WriteFile(serverFolder, "Sub/same.txt", "same", serverTime)
        WriteFile(serverFolder, "Sub/Deep/b.dat", "bytes", serverTime)
        WriteFile(webFolder, "a.txt", "old!", serverTime.AddDays(-1))
        WriteFile(webFolder, "Sub/same.txt", "same", serverTime)
        ' The prefix ends in a slash because HttpListener requires it, and the server adds
        ' EGASPOS/ after it.
        Dim prefix As String = "http://127.0.0.1:" & FormTests.FreePort() & "/"
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EgasServer.exe")
        ' Standard output is redirected so that ReadLine can block until the server prints its
        ' line after listener.Start, which keeps the form's first request from coming before the
        ' server listens.
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & serverFolder & """ " & prefix) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine() ' it says so once it listens
        form = FormTests.ShowForm(webFolder, prefix)
    End Sub

    <Fact>
    Public Sub CheckForUpdateListsTheFilesThatDiffer()
        FormTests.Click(form, "Button1")
        Dim listed = form.Controls("TextBox3").Text.Split({vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' An ordinal sort puts \Sub\Deep\b.dat before \a.txt because 'S' (83) comes before 'a'
        ' (97), so the result does not depend on the order Form1 lists the files.
        Assert.Equal({webFolder & "\Sub\Deep\b.dat", webFolder & "\a.txt"}, listed.OrderBy(Function(line) line, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub WriteToLocalWritesThemWithTheServersDate()
        FormTests.Click(form, "Button1")
        FormTests.Click(form, "Button3")
        For Each name As String In {"a.txt", "Sub/Deep/b.dat"}
            Assert.Equal(File.ReadAllBytes(Path.Combine(serverFolder, name)), File.ReadAllBytes(Path.Combine(webFolder, name)))
            ' Because the written copies carry the server's time and length, the next check finds
            ' nothing to list.
            Assert.Equal(serverTime, File.GetLastWriteTime(Path.Combine(webFolder, name)))
        Next
        FormTests.Click(form, "Button1")
        Assert.Equal("EGAS IS UP-TO-DATE", FormTests.Status(form))
    End Sub

    <Fact>
    Public Sub WriteToLocalReportsFilesTheServerNoLongerHasAndTheServerStillAnswers()
        FormTests.Click(form, "Button1")
        ' The files are deleted after the check, so the list still names them and Write to Local
        ' asks for files the server no longer finds.
        File.Delete(Path.Combine(serverFolder, "a.txt"))
        File.Delete(Path.Combine(serverFolder, "Sub/Deep/b.dat"))
        FormTests.Click(form, "Button3")
        Assert.All(FormTests.Status(form).Split({vbNewLine}, StringSplitOptions.None), Sub(line) Assert.StartsWith("$ERROR$File not found", line))
        ' The server catches each request's error and goes on looping, and with only same.txt
        ' left, which matches, the check reports up to date.
        FormTests.Click(form, "Button1")
        Assert.Equal("EGAS IS UP-TO-DATE", FormTests.Status(form))
    End Sub

    Private Shared Function NewFolder() As String
        ' A GUID name gives each test its own folders, since xUnit builds a new instance, and so
        ' runs the constructor and Dispose, for every test.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    Private Shared Sub WriteFile(ByVal folder As String, ByVal name As String, ByVal text As String, ByVal time As Date)
        Dim fileName As String = Path.Combine(folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        File.WriteAllText(fileName, text)
        ' The time is set after writing because writing the file stamps it with the current time.
        File.SetLastWriteTime(fileName, time)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        ' Kill is needed because the server loops on requests with no way to exit.
        server.Kill()
        Directory.Delete(serverFolder, True)
        Directory.Delete(webFolder, True)
    End Sub
End Class
