' Stand-in for the Zalmenia web server, which cannot be had: the small HTTP/1.1 part of it.
' Mono's HttpListener matches requests to its prefixes by the Host header, so it cannot both stay
' on 127.0.0.1 and answer proxied requests for other hosts (it replies "400 Invalid host").
' This reads one request per connection from a TcpListener (request line, headers, a
' Content-Length body), accepts both "/path" and "http://host/path" targets, and answers with
' Content-Length and "Connection: close". It also takes a multipart/form-data body apart.


Public Class HttpExchange
    Public Method As String = ""
    Public Path As String = ""
    Public RawQuery As String = ""
    Public Query As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte() = New Byte() {}

    Private Shared ReadOnly HeaderEnd As Byte() = {13, 10, 13, 10}

    ' Reads one request; Nothing when the client sent no request line.
    Public Shared Function Read(ByVal stream As Stream) As HttpExchange
        Dim buffer As New MemoryStream()
        Dim chunk(8191) As Byte
        Dim headEnd As Integer = -1
        Do While headEnd < 0
            Dim n As Integer = stream.Read(chunk, 0, chunk.Length)
            If n <= 0 Then Return Nothing
            buffer.Write(chunk, 0, n)
            headEnd = IndexOf(buffer.GetBuffer(), CInt(buffer.Length), HeaderEnd, 0)
            If headEnd < 0 AndAlso buffer.Length > 65536 Then Return Nothing
        Loop
        Dim all As Byte() = buffer.ToArray()
        Dim lines As String() = Encoding.GetEncoding(28591).GetString(all, 0, headEnd).Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim first As String() = lines(0).Split(" "c)
        If first.Length < 2 Then Return Nothing

        Dim req As New HttpExchange()
        req.Method = first(0).ToUpperInvariant()
        Dim target As String = first(1)
        ' A proxied request names the whole address: keep only its path and query.
        If target.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse target.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Dim slash As Integer = target.IndexOf("/"c, target.IndexOf("//", StringComparison.Ordinal) + 2)
            target = If(slash < 0, "/", target.Substring(slash))
        End If
        Dim q As Integer = target.IndexOf("?"c)
        If q >= 0 Then
            req.Path = target.Substring(0, q)
            req.RawQuery = target.Substring(q + 1)
        Else
            req.Path = target
        End If
        For Each pair As String In req.RawQuery.Split("&"c)
            If pair = "" Then Continue For
            Dim eq As Integer = pair.IndexOf("="c)
            Dim key As String = If(eq < 0, pair, pair.Substring(0, eq))
            Dim value As String = If(eq < 0, "", pair.Substring(eq + 1))
            req.Query(WebUtility.UrlDecode(key)) = WebUtility.UrlDecode(value)
        Next
        For i As Integer = 1 To lines.Length - 1
            Dim colon As Integer = lines(i).IndexOf(":"c)
            If colon > 0 Then req.Headers(lines(i).Substring(0, colon).Trim()) = lines(i).Substring(colon + 1).Trim()
        Next

        Dim length As Integer = 0
        ' Only Content-Length sets the body's size, unlike an HTTP/1.1 server, which also decodes
        ' a chunked body; a chunked request gets as its Body just the raw bytes that came with the
        ' headers.
        If req.Headers.ContainsKey("Content-Length") Then Integer.TryParse(req.Headers("Content-Length"), length)
        Dim body As New MemoryStream()
        body.Write(all, headEnd + 4, all.Length - headEnd - 4)
        If body.Length < length AndAlso req.Headers.ContainsKey("Expect") AndAlso req.Headers("Expect").ToLowerInvariant() = "100-continue" Then
            Dim cont As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            stream.Write(cont, 0, cont.Length)
            stream.Flush()
        End If
        Do While body.Length < length
            Dim n As Integer = stream.Read(chunk, 0, CInt(Math.Min(chunk.Length, length - body.Length)))
            If n <= 0 Then Exit Do
            body.Write(chunk, 0, n)
        Loop
        req.Body = body.ToArray()
        Return req
    End Function

    Public Function Param(ByVal name As String) As String
        If Query.ContainsKey(name) Then Return Query(name)
        Return ""
    End Function

    Public Shared Sub Write(ByVal stream As Stream, ByVal status As Integer, ByVal contentType As String, ByVal body As Byte())
        Dim reason As String
        Select Case status
            Case 200 : reason = "OK"
            Case 400 : reason = "Bad Request"
            Case 404 : reason = "Not Found"
            ' Every status other than 200, 400 and 404 goes out with the reason phrase "Internal
            ' Server Error", unlike HTTP/1.1, where the phrase matches the code.
            Case Else : reason = "Internal Server Error"
        End Select
        Dim head As String = "HTTP/1.1 " & status & " " & reason & vbCrLf &
                             "Content-Type: " & contentType & vbCrLf &
                             "Content-Length: " & body.Length & vbCrLf &
                             "Connection: close" & vbCrLf & vbCrLf
        Dim headBytes As Byte() = Encoding.ASCII.GetBytes(head)
        stream.Write(headBytes, 0, headBytes.Length)
        stream.Write(body, 0, body.Length)
        stream.Flush()
    End Sub

    ' Finds the multipart part named "file" (as WebClient.UploadFile sends it) and returns its
    ' bytes; fileName gets the filename it names. Nothing when there is no such part.
    Public Function FilePart(ByRef fileName As String) As Byte()
        Dim type As String = If(Headers.ContainsKey("Content-Type"), Headers("Content-Type"), "")
        Dim at As Integer = type.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase)
        If Not type.ToLowerInvariant().StartsWith("multipart/form-data") OrElse at < 0 Then Return Nothing
        Dim boundary As String = type.Substring(at + 9).Split(";"c)(0).Trim().Trim(""""c)
        Dim delimiter As Byte() = Encoding.ASCII.GetBytes("--" & boundary)
        Dim nextDelimiter As Byte() = Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary)

        Dim pos As Integer = IndexOf(Body, Body.Length, delimiter, 0)
        Do While pos >= 0
            Dim partStart As Integer = pos + delimiter.Length
            ' "--" right after the boundary closes the body.
            If partStart + 1 < Body.Length AndAlso Body(partStart) = 45 AndAlso Body(partStart + 1) = 45 Then Exit Do
            partStart += 2 ' the CRLF after the boundary
            Dim headStop As Integer = IndexOf(Body, Body.Length, HeaderEnd, partStart)
            If headStop < 0 Then Exit Do
            Dim partEnd As Integer = IndexOf(Body, Body.Length, nextDelimiter, headStop + 4)
            If partEnd < 0 Then Exit Do
            Dim partHead As String = Encoding.UTF8.GetString(Body, partStart, headStop - partStart)
            Dim disposition As String = ""
            For Each line As String In partHead.Split(New String() {vbCrLf}, StringSplitOptions.None)
                If line.StartsWith("Content-Disposition:", StringComparison.OrdinalIgnoreCase) Then disposition = line
            Next
            If disposition.Contains("name=""file""") Then
                Dim f As Integer = disposition.IndexOf("filename=""", StringComparison.OrdinalIgnoreCase)
                If f >= 0 Then
                    Dim rest As String = disposition.Substring(f + 10)
                    fileName = rest.Substring(0, Math.Max(0, rest.IndexOf(""""c)))
                Else
                    fileName = ""
                End If
                Dim data(partEnd - headStop - 4 - 1) As Byte
                Array.Copy(Body, headStop + 4, data, 0, data.Length)
                Return data
            End If
            pos = partEnd + 2
        Loop
        Return Nothing
    End Function

    Private Shared Function IndexOf(ByVal data As Byte(), ByVal count As Integer, ByVal pattern As Byte(), ByVal start As Integer) As Integer
        For i As Integer = start To count - pattern.Length
            Dim j As Integer = 0
            Do While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            Loop
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function
End Class
