Imports System.IO
Imports System.IO.Compression
Imports System.Web
''' <summary>
''' Form1 keeps state between clicks. Button1 sets webfolder and serverURL and fills ServerResult
''' with the server's file list. Button3 reads that list to download files, so it depends on Button1
''' having run first.
''' </summary>
Public Class Form1
    Dim webfolder As String
    Dim serverURL As String
    ''' <summary>
    ''' Button1 stores the raw server reply here and then replaces it with the decompressed text.
    ''' Button3 clears it after a download pass. An empty value means nothing is pending.
    ''' </summary>
    Dim ServerResult As String
    Private Function vbLeft(ByRef s As String, ByRef n As Integer) As String
        vbLeft = Microsoft.VisualBasic.Left(s, n)
    End Function
    Private Function vbRight(ByRef s As String, ByRef n As Integer) As String
        vbRight = Microsoft.VisualBasic.Right(s, n)
    End Function
    Private Function vbLen(ByRef s As String) As Integer
        vbLen = Len(s)
    End Function
    ''' <summary>
    ''' Removes one trailing Slash character, changing the caller's string through ByRef. For
    ''' example, "C:\web\" becomes "C:\web", but "C:\web\\" still ends with one backslash.
    ''' </summary>
    Private Sub RemoveSlash(ByRef s As String, ByRef Slash As String)
        If (vbRight(s, 1)) = Slash Then
            s = vbLeft(s, vbLen(s) - 1)
        End If
    End Sub
    ''' <summary>
    ''' Posts strSendData as a UTF-8 form body with a 15 second timeout and returns the whole
    ''' response text. Any exception is turned into a return value that starts with "$ERROR$", so
    ''' callers check that prefix instead of catching.
    ''' </summary>
    Private Function HTTPPost(ByRef url As String, ByRef strSendData As String) As String
        Try
            Dim webRequest As Net.WebRequest = Net.WebRequest.Create(url)
            Dim dataStream As IO.Stream
            Dim postData As Byte() = System.Text.Encoding.UTF8.GetBytes(strSendData)

            webRequest.Method = "POST"
            webRequest.ContentType = "application/x-www-form-urlencoded"
            webRequest.ContentLength = postData.Length
            webRequest.Timeout = 15000
            dataStream = webRequest.GetRequestStream()
            dataStream.Write(postData, 0, postData.Length)
            dataStream.Close()

            Dim webResponse As Net.WebResponse = webRequest.GetResponse()
            dataStream = webResponse.GetResponseStream()
            Dim Reader As New IO.StreamReader(dataStream)
            Dim strResult As String = Reader.ReadToEnd()
            Reader.Close()
            dataStream.Close()
            webResponse.Close()
            webRequest = Nothing
            webResponse = Nothing
            HTTPPost = strResult
        Catch ex As Exception
            HTTPPost = "$ERROR$" & ex.ToString()
        End Try
    End Function
    ''' <summary>
    ''' Walks the tree depth first and appends one record per file to xbuff:
    ''' FOLDER*name?length*lastwrite&lt;br&gt;. FOLDER is the path, upper-cased, with its first
    ''' rPrefix characters cut off. With rPrefix 7 for "C:\web\", root files get an empty folder
    ''' part and "C:\web\img\a" gives "IMG\A".
    ''' </summary>
    Private Sub FileRecursive(ByRef rPrefix As Integer, ByVal fldName As String, ByVal filter As String, ByRef xbuff As System.Text.StringBuilder)
        Dim folder As New DirectoryInfo(fldName)
        Dim fileList As FileInfo()
        Dim subfldList As DirectoryInfo()
        Dim fj As FileInfo
        Dim fldj As DirectoryInfo
        fileList = folder.GetFiles()
        subfldList = folder.GetDirectories()
        For Each fj In fileList
            ' remove root folder's prefix
            xbuff.Append(UCase(vbRight(fldName, Len(fldName) - rPrefix)) & "*" & fj.Name & "?" & fj.Length & "*" & fj.LastWriteTime & "<br>")
        Next
        ' recursive
        For Each fldj In subfldList
            FileRecursive(rPrefix, fldj.FullName, filter, xbuff)
        Next fldj
        folder = Nothing
        subfldList = Nothing
        fileList = Nothing
    End Sub
    ''' <summary>
    ''' Makes two POSTs with the same FileSpec body. The first, to urlDate, returns the server's
    ''' timestamp text. The second, to url, streams the file content. Returns "" on success,
    ''' otherwise error or exception text.
    ''' </summary>
    Private Function FileDownload(ByRef url As String, ByRef urlDate As String, ByRef FileSpec As String, ByRef filePath As String) As String
        Dim Stream As Stream
        Dim ServerRespondTime As String
        Dim postData As Byte()
        Dim buffer As Byte()
        Dim bytesRead As Integer
        Try
            ' check dateTime
            Dim webRequest As Net.WebRequest = Net.WebRequest.Create(urlDate)
            Dim webResponse As Net.WebResponse
            postData = System.Text.Encoding.UTF8.GetBytes(FileSpec)
            webRequest.Method = "POST"
            webRequest.ContentType = "application/x-www-form-urlencoded"
            webRequest.ContentLength = postData.Length
            webRequest.Timeout = 30000

            Stream = webRequest.GetRequestStream()
            Stream.Write(postData, 0, postData.Length)
            Stream.Close()

            webResponse = webRequest.GetResponse()
            Stream = webResponse.GetResponseStream()
            Dim Reader As New IO.StreamReader(Stream)
            ServerRespondTime = Reader.ReadToEnd()
            Reader.Close()
            Stream.Close()
            Reader = Nothing

            ' start the com
            webRequest = Net.WebRequest.Create(url)

            webRequest.Method = "POST"
            webRequest.ContentType = "application/x-www-form-urlencoded"
            webRequest.ContentLength = postData.Length
            webRequest.Timeout = 60000
            Stream = webRequest.GetRequestStream()
            Stream.Write(postData, 0, postData.Length)
            Stream.Close()

            ' read the stream of data

            webResponse = webRequest.GetResponse()
            Stream = webResponse.GetResponseStream()

            Dim stringResult As String
            ' write to local file
            Dim MyFile As FileStream
            Dim pos As Integer

            ' ReDim with upper bound 1024 gives a 1025-byte buffer. The first chunk is decoded as
            ' UTF-8 only to spot an "$ERROR$" reply before the local file is touched. Otherwise
            ' those same bytes are written as the first chunk below.
            ReDim buffer(1024)
            bytesRead = Stream.Read(buffer, 0, buffer.Length)
            stringResult = System.Text.Encoding.UTF8.GetString(buffer, 0, bytesRead)
            If vbLeft(stringResult, Len("$ERROR$")) = "$ERROR$" Then
                FileDownload = stringResult
                Stream.Close()
                webResponse.Close()
                Exit Function
            End If

            ' The old file is deleted before it is recreated. Button3 first resets a file's
            ' attributes to Normal, because earlier passes leave files read-only.
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If

            ' If creating the file fails, the parent folder is built from the text before the last
            ' backslash and the create is retried once. A second failure goes to the outer Catch.
            Try
                MyFile = New FileStream(filePath, FileMode.Create)
            Catch ex As Exception
                pos = InStrRev(filePath, "\")
                Directory.CreateDirectory(vbLeft(filePath, pos - 1))
                MyFile = New FileStream(filePath, FileMode.Create)
            End Try


            Try
                While bytesRead > 0
                    MyFile.Write(buffer, 0, bytesRead)
                    bytesRead = Stream.Read(buffer, 0, buffer.Length)
                End While
            Finally
                ' Close, close it
                Stream.Close()
                MyFile.Close()
            End Try
            webResponse.Close()
            webResponse = Nothing
            webRequest = Nothing
            ' fix the date
            Dim finfo As FileInfo
            finfo = New FileInfo(filePath)
            ' CDate parses the first reply using the current culture. A reply that is not a date
            ' throws and is reported as an error, even though the file content has already been
            ' written.
            finfo.LastWriteTime = CDate(ServerRespondTime)
            finfo = Nothing
            FileDownload = ""
        Catch exc As Exception
            FileDownload = exc.ToString()
        End Try
    End Function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Normalizes both inputs and builds the listing of local files. It then posts the listing
    ''' gzip-compressed, base64-encoded and URL-encoded as clientinfo to ClientFileCheck.aspx.
    ''' Stripping a trailing "/" first keeps "/EGASPOS" from producing a double slash.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        webfolder = TextBox1.Text
        serverURL = TextBox2.Text
        RemoveSlash(webfolder, "\")
        RemoveSlash(serverURL, "/")
        serverURL = serverURL & "/EGASPOS"

        TextBox3.Text = ""
        StatusBox.Text = ""
        Dim buf As New System.Text.StringBuilder
        Try
            ' The prefix length counts the trailing backslash, so listed folders start below the
            ' root. For example, webfolder "C:\web" gives 7.
            FileRecursive(Len(webfolder & "\"), webfolder & "\", "", buf)
        Catch ex As Exception
            statusMsg(webfolder & " not found or you have no permissions")
            Exit Sub
        End Try
        ServerResult = HTTPPost(serverURL & "/ClientFileCheck.aspx", "clientinfo=" + HttpUtility.UrlEncode(AyCompress(buf.ToString)))

        ' An empty reply means nothing needs updating. Otherwise the reply is either "$ERROR$"
        ' text or a base64 gzip list of relative paths separated by <br>.
        If ServerResult <> "" Then
            If vbLeft(ServerResult, Len("$ERROR$")) <> "$ERROR$" Then
                Try
                    ServerResult = AyDeCompress(ServerResult)
                    Dim tmpArray() As String
                    tmpArray = Split(ServerResult, "<br>")
                    Dim i As Integer
                    ' Each entry ends with "<br>", so Split leaves an empty last element, which
                    ' the loop skips. For example, "a<br>b<br>" splits to three elements with
                    ' UBound 2, and the loop runs for indexes 0 and 1 only.
                    For i = 0 To UBound(tmpArray) - 1
                        ' Entries are appended to webfolder with no separator added between them.
                        TextBox3.Text = TextBox3.Text & webfolder & tmpArray(i) & vbNewLine
                    Next i
                Catch ex As Exception
                    statusMsg(ServerResult)
                End Try
            Else
                statusMsg(ServerResult)
            End If
        Else
            statusMsg("EGAS IS UP-TO-DATE")
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
    Private Sub statusMsg(ByVal text) ' Logging Module
        StatusBox.Text = StatusBox.Text & text & vbNewLine
    End Sub

    ''' <summary>
    ''' Downloads every entry from the last check into webfolder and marks each downloaded file
    ''' read-only. Hidden is added for some file types.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If ServerResult = "" Then
            statusMsg("Nothing to write. Check for Update first!")
            Exit Sub
        End If
        Dim msgResult As String
        Dim tmpArray() As String
        tmpArray = Split(ServerResult, "<br>")
        Dim i As Integer
        Dim localFile, remoteFile As String
        For i = 0 To UBound(tmpArray) - 1
            ' The server is asked for the entry under a "WWW" prefix. The same entry, appended to
            ' webfolder, gives the local target.
            remoteFile = "WWW" & tmpArray(i)
            localFile = webfolder & tmpArray(i)
            ' Entries whose resolved path falls outside webfolder, for example ones containing
            ' "..", are reported and skipped.
            If Not IsInsideFolder(webfolder, localFile) Then
                statusMsg(localFile & " is outside " & webfolder & "\, skipped.")
                Continue For
            End If
            ' Attributes are reset here because the previous pass set ReadOnly. Without this,
            ' File.Delete in FileDownload would fail on that file.
            If File.Exists(localFile) Then
                File.SetAttributes(localFile, FileAttributes.Normal)
            End If
            msgResult = FileDownload(serverURL & "/RenderFile.aspx", serverURL & "/RenderFileDate.aspx", "remfile=" & TBTEncrypt(remoteFile), localFile)
            If msgResult <> "" Then
                statusMsg(msgResult)
            Else
                statusMsg(localFile)
                Try
                    ' Compares the last four characters in lower case. ".aspx" matches as "aspx",
                    ' and the same holds for ".yrpt", ".prpt" and ".dll". These files get Hidden
                    ' plus ReadOnly; all others get ReadOnly only.
                    Select Case LCase(vbRight(localFile, 4))
                        Case "aspx", "yrpt", "prpt", ".dll"
                            File.SetAttributes(localFile, FileAttributes.Hidden Or FileAttributes.ReadOnly)
                        Case Else
                            File.SetAttributes(localFile, FileAttributes.ReadOnly)
                    End Select
                Catch e2 As Exception
                    statusMsg("Failed to set file attribute.")
                End Try
            End If
        Next
        ' The list is cleared even when some downloads failed, so a new check is needed before
        ' writing again.
        ServerResult = ""
    End Sub
    ''' <summary>
    ''' Resolves both paths and compares their starts, ignoring case. The base is forced to end in
    ''' exactly one separator, so "C:\webx\f" does not count as inside "C:\web". Any resolution
    ''' error returns False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(baseFolder & "\").TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(candidate)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the text through a StreamWriter into gzip and base64-encodes the result. Closing sw
    ''' flushes and closes the gzip stream, which writes the gzip footer before ToArray reads the
    ''' bytes.
    ''' </summary>
    Private Function AyCompress(ByRef plainText As String) As String

        Dim ByteArray() As Byte
        Dim stream As New IO.MemoryStream()
        Dim zipStream As New IO.Compression.GZipStream(stream, IO.Compression.CompressionMode.Compress)
        Dim sw As New IO.StreamWriter(zipStream)

        sw.Write(plainText)
        sw.Close()
        ByteArray = stream.ToArray()
        Return Convert.ToBase64String(ByteArray, 0, ByteArray.Length)
    End Function
    ''' <summary>
    ''' Reverses AyCompress. Input that is not valid base64 or gzip throws, and Button1 catches this
    ''' and shows the raw reply instead.
    ''' </summary>
    Public Function AyDeCompress(ByRef compressedText As String) As String
        Dim stream As New System.IO.MemoryStream(System.Convert.FromBase64String(compressedText))
        Dim unzipped As New GZipStream(stream, CompressionMode.Decompress)
        Dim textReader As New System.IO.StreamReader(unzipped)
        Dim unzippedText As String = textReader.ReadToEnd()
        textReader.Close()
        Return unzippedText
    End Function
    ''' <summary>
    ''' Brings code back toward 0..255 with a single subtraction or addition of 255 and returns it
    ''' as decimal text. The caller's variable also changes through ByRef. For example, 300 gives
    ''' 45, but 600 gives 345.
    ''' </summary>
    Private Function EncryptABS(ByRef code As Integer) As String
        If code > 255 Then
            code = code - 255
        ElseIf code < 0 Then
            code = code + 255
        End If
        EncryptABS = CStr(code)
    End Function
    ''' <summary>
    ''' Output is the 6-digit prefixNum, then one decimal number per character, then the 6-digit
    ''' suffixNum, with no separators between the numbers. For each character, the code adds the
    ''' character value of a key digit (position idx Mod 12), wraps the sum, passes it through Chr
    ''' and Asc, and adds offset. For example, with suffixNum 512345 the offset is 512; "W" (87)
    ''' plus key digit "5" (53) gives 140, then 652.
    ''' </summary>
    Private Function TBTEncrypt(ByVal strText As String) As String
        ' Encrypt string with pass number.
        Dim charCode As Integer
        Dim idx As Integer
        Dim prefixNum As Integer
        Dim suffixNum As Integer
        Dim offset As Integer
        Dim key As String
        Dim generator As Random
        Dim suffixText As String
        Dim result As String
        generator = New Random
        ' Random.Next excludes its upper bound, so both numbers always have 6 digits. This makes
        ' the key 12 digits long and keeps offset between 101 and 744.
        prefixNum = generator.Next(103000, 999179)
        suffixNum = generator.Next(101000, 744999)
        suffixText = CStr(suffixNum)
        offset = CInt(vbLeft(suffixText, 3))
        key = CStr(prefixNum) & CStr(suffixNum)
        result = ""
        For idx = 0 To Len(strText) - 1
            charCode = Asc(Mid(strText, idx + 1, 1))
            charCode = charCode + Asc(Mid(key, (idx Mod (Len(key))) + 1, 1))
            result = result & CStr(Asc(Chr(EncryptABS(charCode))) + offset)
        Next idx
        generator = Nothing
        TBTEncrypt = CStr(prefixNum) & result & CStr(suffixNum)
    End Function

End Class
