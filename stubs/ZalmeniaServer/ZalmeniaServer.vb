' Stand-in for the Zalmenia web server, which cannot be had: it answers the add-in's calls
' (account check, folder check, file upload, profile download, the mail's page, update files)
' from a data folder, on 127.0.0.1 only.
'
' Run: mono ZalmeniaServer.exe <port> <dataFolder>
' It also serves as the HTTP proxy for the fixed update addresses (http_proxy=http://127.0.0.1:<port>):
' requests are answered by their path, whatever their Host.
'
' Data folder:
'   accounts.xml          <accounts><account user="demo" password="secret" company="100"/></accounts>
'   profiles/<company>.xml  that company's profile configuration (a <config> document, as the
'                         add-in's zalmenia_config.xml)
'   downloads/<name>      update files, served at /support/downloads/<name> (404 when missing)
'   mails/<mailId>/       the files uploaded for each mail (made by uploads)
'   server.log            one line per request: time, method, path?query (appended)
'
' Endpoints:
'   GET  /zalmenia/outlook/file_upload.php?accountCheck=1&userAccount=1&user=U&okey=P&cmpcd=C -> 1 or 0
'   POST /zalmenia/outlook/file_upload.php?mailId=M&fileCheck=1   -> 1 when mails/M exists, else 0
'   POST /zalmenia/outlook/file_upload.php?mailId=M  (multipart, part "file") -> stores mails/M/<name>, 1
'   GET  /zalmenia/outlook/email_in.php?emode=XML&cmpcd=C&uname=U&pkey=P&olk_profile=1 -> profiles/C.xml
'   GET  /zalmenia/outlook/email_in.php?emode=IN&...  -> HTML page: action, sender, subject, stored files
'   GET  /support/downloads/<name>                     -> downloads/<name>
'   anything else -> 404


Public Module ZalmeniaServer
    Private DataFolder As String
    Private ReadOnly LogLock As New Object()

    Public Function Main(ByVal args As String()) As Integer
        Dim port As Integer
        If args.Length < 2 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: mono ZalmeniaServer.exe <port> <dataFolder>")
            Return 2
        End If
        DataFolder = Path.GetFullPath(args(1))
        Directory.CreateDirectory(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("ZalmeniaServer listening on http://127.0.0.1:" & port & "/ data " & DataFolder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(AddressOf Serve)
            worker.IsBackground = True
            worker.Start(client)
        Loop
    End Function

    Private Sub Serve(ByVal state As Object)
        Dim client As TcpClient = CType(state, TcpClient)
        Try
            client.ReceiveTimeout = 30000
            Dim stream As NetworkStream = client.GetStream()
            Dim req As HttpExchange = HttpExchange.Read(stream)
            If req Is Nothing Then Return
            Log(req.Method & " " & req.Path & If(req.RawQuery = "", "", "?" & req.RawQuery))
            Dim status As Integer = 200
            Dim contentType As String = "text/plain; charset=utf-8"
            Dim body As Byte()
            Try
                body = Answer(req, status, contentType)
            Catch ex As Exception
                status = 500
                contentType = "text/plain; charset=utf-8"
                body = Encoding.UTF8.GetBytes("Server error: " & ex.Message)
                Log("  error: " & ex.Message)
            End Try
            HttpExchange.Write(stream, status, contentType, body)
        Catch ex As Exception
            Console.Error.WriteLine("connection error: " & ex.Message)
        Finally
            client.Close()
        End Try
    End Sub

    Private Sub Log(ByVal line As String)
        SyncLock LogLock
            line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & line
            Console.WriteLine(line)
            File.AppendAllText(Path.Combine(DataFolder, "server.log"), line & vbLf)
        End SyncLock
    End Sub

    Private Function Answer(ByVal req As HttpExchange, ByRef status As Integer, ByRef contentType As String) As Byte()
        If req.Path = "/zalmenia/outlook/file_upload.php" Then
            If req.Param("accountCheck") = "1" Then
                Return Text(If(IsAccount(req.Param("user"), req.Param("okey"), req.Param("cmpcd")), "1", "0"))
            End If
            Dim mailId As String = req.Param("mailId")
            If req.Method = "POST" AndAlso mailId <> "" Then
                If Not IsPlainName(mailId) Then
                    status = 400
                    Return Text("Invalid mailId")
                End If
                Dim mailFolder As String = Path.Combine(Path.Combine(DataFolder, "mails"), mailId)
                If req.Param("fileCheck") = "1" Then
                    Return Text(If(Directory.Exists(mailFolder), "1", "0"))
                End If
                Dim fileName As String = ""
                Dim data As Byte() = req.FilePart(fileName)
                ' The add-in builds its paths with "\": keep what follows the last "/" or "\".
                fileName = fileName.Substring(fileName.LastIndexOfAny(New Char() {"/"c, "\"c}) + 1)
                If data Is Nothing OrElse Not IsPlainName(fileName) Then
                    status = 400
                    Return Text("No file")
                End If
                Directory.CreateDirectory(mailFolder)
                File.WriteAllBytes(Path.Combine(mailFolder, fileName), data)
                Return Text("1")
            End If

        ElseIf req.Path = "/zalmenia/outlook/email_in.php" AndAlso req.Method = "GET" Then
            Dim company As String = req.Param("cmpcd")
            Dim known As Boolean = IsAccount(req.Param("uname"), req.Param("pkey"), company)
            If req.Param("emode") = "XML" Then
                If Not known Then Return Text("Invalid account")
                Dim profile As String = Path.Combine(Path.Combine(DataFolder, "profiles"), company & ".xml")
                If IsPlainName(company) AndAlso File.Exists(profile) Then
                    contentType = "text/xml; charset=utf-8"
                    Return File.ReadAllBytes(profile)
                End If
                status = 404
                Return Text("No profiles for company " & company)
            ElseIf req.Param("emode") = "IN" Then
                If Not known Then Return Text("Invalid account")
                contentType = "text/html; charset=utf-8"
                Return Encoding.UTF8.GetBytes(MailPage(req))
            End If

        ElseIf req.Path.StartsWith("/support/downloads/") AndAlso req.Method = "GET" Then
            Dim name As String = WebUtility.UrlDecode(req.Path.Substring("/support/downloads/".Length))
            Dim file As String = Path.Combine(Path.Combine(DataFolder, "downloads"), name)
            If IsPlainName(name) AndAlso System.IO.File.Exists(file) Then
                contentType = If(name.ToLowerInvariant().EndsWith(".txt"), "text/plain; charset=utf-8", "application/octet-stream")
                Return System.IO.File.ReadAllBytes(file)
            End If
        End If

        status = 404
        Return Text("Not found")
    End Function

    ' The page the add-in opens for a mail: the action, sender, subject and the mail's stored files.
    Private Function MailPage(ByVal req As HttpExchange) As String
        Dim page As New StringBuilder()
        page.Append("<!DOCTYPE html>" & vbLf & "<html><head><meta charset=""utf-8""><title>Zalmenia</title></head><body>" & vbLf)
        page.Append("<h1>Zalmenia</h1>" & vbLf)
        page.Append("<p>Action: " & Html(req.Param("apmid")) & "</p>" & vbLf)
        page.Append("<p>Sender: " & Html(req.Param("sname")) & " &lt;" & Html(req.Param("email")) & "&gt;</p>" & vbLf)
        page.Append("<p>Subject: " & Html(req.Param("subj")) & "</p>" & vbLf)
        Dim mailId As String = req.Param("mailId")
        Dim mailFolder As String = Path.Combine(Path.Combine(DataFolder, "mails"), mailId)
        page.Append("<h2>Files of mail " & Html(mailId) & "</h2>" & vbLf)
        If IsPlainName(mailId) AndAlso Directory.Exists(mailFolder) Then
            Dim names As New List(Of String)
            For Each f As String In Directory.GetFiles(mailFolder)
                names.Add(Path.GetFileName(f))
            Next
            names.Sort(StringComparer.Ordinal)
            page.Append("<ul>" & vbLf)
            For Each n As String In names
                page.Append("<li>" & Html(n) & "</li>" & vbLf)
            Next
            page.Append("</ul>" & vbLf)
        Else
            page.Append("<p>No files.</p>" & vbLf)
        End If
        page.Append("</body></html>" & vbLf)
        Return page.ToString()
    End Function

    Private Function IsAccount(ByVal user As String, ByVal password As String, ByVal company As String) As Boolean
        Dim file As String = Path.Combine(DataFolder, "accounts.xml")
        If user = "" OrElse company = "" OrElse Not System.IO.File.Exists(file) Then Return False
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.Load(file)
        For Each account As XmlElement In doc.SelectNodes("/accounts/account")
            If account.GetAttribute("user") = user AndAlso account.GetAttribute("password") = password AndAlso account.GetAttribute("company") = company Then
                Return True
            End If
        Next
        Return False
    End Function

    ' A single file or folder name: nothing that could leave the data folder.
    Private Function IsPlainName(ByVal name As String) As Boolean
        Return name <> "" AndAlso name <> "." AndAlso name <> ".." AndAlso name.IndexOfAny(New Char() {"/"c, "\"c, ChrW(0)}) < 0
    End Function

    Private Function Text(ByVal s As String) As Byte()
        Return Encoding.UTF8.GetBytes(s)
    End Function

    Private Function Html(ByVal s As String) As String
        Return WebUtility.HtmlEncode(s)
    End Function
End Module
