' A stand-in for the EGAS POS server, which can't be had here. It serves the files under FOLDER
' to EgasUpdate's Form1 at PREFIX & "EGASPOS/", answering the three pages that Form1 posts to:
' ClientFileCheck.aspx, RenderFileDate.aspx and RenderFile.aspx.
' Start: mono EgasServer.exe FOLDER PREFIX   e.g. mono EgasServer.exe /srv/egas http://127.0.0.1:8085/
Module EgasServer
    Dim root As String

    Sub Main(ByVal args() As String)
        root = Path.GetFullPath(args(0)).TrimEnd(Path.DirectorySeparatorChar)
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(1))
        listener.Start()
        Console.WriteLine("EGAS server stand-in: serving " & root & " at " & args(1) & "EGASPOS/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim answer As Byte()
            Try
                Dim reader As New StreamReader(context.Request.InputStream)
                Dim form = HttpUtility.ParseQueryString(reader.ReadToEnd())
                reader.Close()
                Select Case LCase(context.Request.Url.AbsolutePath)
                    Case "/egaspos/clientfilecheck.aspx"
                        answer = Encoding.UTF8.GetBytes(FileCheck(DeCompress(form("clientinfo"))))
                    Case "/egaspos/renderfiledate.aspx"
                        answer = Encoding.UTF8.GetBytes(CStr(File.GetLastWriteTime(ServedFile(form("remfile")))))
                    Case "/egaspos/renderfile.aspx"
                        answer = File.ReadAllBytes(ServedFile(form("remfile")))
                    Case Else
                        Throw New FileNotFoundException("No such page: " & context.Request.Url.AbsolutePath)
                End Select
            Catch ex As Exception
                answer = Encoding.UTF8.GetBytes("$ERROR$" & ex.Message)
            End Try
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub

    ' The client's records are FOLDER*NAME?LENGTH*LASTWRITETIME<br>, FOLDER upper-cased and below its web folder.
    ' The answer lists each served file that the client lacks or holds with another length or time, as \PATH\NAME<br>.
    Private Function FileCheck(ByVal clientInfo As String) As String
        Dim clientFiles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each record As String In Split(clientInfo, "<br>")
            If record = "" Then Continue For
            Dim star As Integer = InStr(record, "*")
            Dim rest As String = Mid(record, star + 1)
            Dim mark As Integer = InStrRev(rest, "?")
            Dim folder As String = Left(record, star - 1).Replace("/", "\")
            If folder <> "" Then folder = "\" & folder
            clientFiles(folder & "\" & Left(rest, mark - 1)) = Mid(rest, mark + 1)
        Next
        Dim result As New StringBuilder
        For Each fileName As String In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
            Dim info As New FileInfo(fileName)
            Dim remote As String = Mid(fileName, Len(root) + 1).Replace(Path.DirectorySeparatorChar, "\")
            Dim clientFile As String = Nothing
            If clientFiles.TryGetValue(remote, clientFile) Then
                Dim mark As Integer = InStr(clientFile, "*")
                Dim serverTime As Date = info.LastWriteTime.AddTicks(-(info.LastWriteTime.Ticks Mod TimeSpan.TicksPerSecond))
                If CLng(Left(clientFile, mark - 1)) = info.Length AndAlso CDate(Mid(clientFile, mark + 1)) = serverTime Then Continue For
            End If
            result.Append(remote & "<br>")
        Next
        If result.Length = 0 Then Return ""
        Return Compress(result.ToString())
    End Function

    ' remfile is Form1.TBTEncrypt of "WWW\PATH\NAME", where WWW stands for the served folder.
    Private Function ServedFile(ByVal remFile As String) As String
        Dim remote As String = TBTDecrypt(remFile)
        If Left(remote, 4) <> "WWW\" Then Throw New ArgumentException("Not a file of WWW: " & remote)
        Dim fileName As String = root & Mid(remote, 4).Replace("\", Path.DirectorySeparatorChar)
        If Not File.Exists(fileName) Then Throw New FileNotFoundException("File not found: " & remote)
        Return fileName
    End Function

    ' Reads back Form1.TBTEncrypt: six digits of prefix, three digits a character, six digits of suffix.
    ' The key is prefix and suffix, the offset the suffix's first three digits; a code over 255 was wrapped by 255.
    Private Function TBTDecrypt(ByVal code As String) As String
        Dim key As String = Left(code, 6) & Right(code, 6)
        Dim offset As Integer = CInt(Left(Right(code, 6), 3))
        Dim result As New StringBuilder
        For idx As Integer = 0 To (Len(code) - 12) \ 3 - 1
            Dim charCode As Integer = CInt(Mid(code, 7 + idx * 3, 3)) - offset - Asc(Mid(key, (idx Mod 12) + 1, 1))
            If charCode < 0 Then charCode = charCode + 255
            result.Append(Chr(charCode))
        Next
        Return result.ToString()
    End Function

    Private Function Compress(ByVal text As String) As String
        Dim stream As New MemoryStream()
        Dim writer As New StreamWriter(New GZipStream(stream, CompressionMode.Compress))
        writer.Write(text)
        writer.Close()
        Return Convert.ToBase64String(stream.ToArray())
    End Function

    Private Function DeCompress(ByVal text As String) As String
        Dim reader As New StreamReader(New GZipStream(New MemoryStream(Convert.FromBase64String(text)), CompressionMode.Decompress))
        DeCompress = reader.ReadToEnd()
        reader.Close()
    End Function
End Module
