' Stand-in for the LINE Notify service (https://notify-api.line.me/api/notify), for CalbeNor's
' tests and local runs. Accepts what src/C_LineAPINotifyPlus.vb sends: POST /api/notify with
' "Authorization: Bearer <token>" and either a form-urlencoded body "message=..." (SendMessages,
' WebClient) or multipart/form-data with parts "message" and "imageFile" (SendImageByMachine,
' SendImageByPerson, HttpClient). Each accepted request appends one line to the log file:
'   token=<token><TAB>message=<text, CR/LF as \n, TAB as \t, \ as \\><TAB>image=<bytes or 0>
' Usage: dotnet run --project stubs/linenotify -- [--port 5088] [--log ./linenotify.log]
Imports System.IO
Imports System.Net
Imports System.Text

Module Program
    Private ReadOnly Utf8 As New UTF8Encoding(False)
    Private LogPath As String = "linenotify.log"

    Function Main(args As String()) As Integer
        Dim port = 5088
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = Integer.Parse(args(i + 1))
            If args(i) = "--log" Then LogPath = args(i + 1)
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{port}")
        While True
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.Error.WriteLine("error: " & ex.Message)
                Try : Reply(ctx, 500, "Internal error") : Catch : End Try
            End Try
        End While
        Return 0
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, message As String)
        Dim body = Utf8.GetBytes($"{{""status"":{status},""message"":""{message}""}}")
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        If req.Url.AbsolutePath <> "/api/notify" Then Reply(ctx, 404, "Not found") : Return
        If req.HttpMethod <> "POST" Then Reply(ctx, 405, "Method not allowed") : Return
        Dim auth = If(req.Headers("Authorization"), "").Trim()
        Dim token = ""
        If auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then token = auth.Substring(7).Trim()
        ' Any non-empty bearer token is accepted here, while LINE Notify checks the token and
        ' answers 401 for one it does not recognise.
        If token = "" Then Reply(ctx, 401, "Invalid access token") : Return

        Dim body As Byte()
        Using ms As New MemoryStream()
            req.InputStream.CopyTo(ms)
            body = ms.ToArray()
        End Using
        Dim contentType = If(req.ContentType, "")
        Dim message As String = Nothing
        Dim imageBytes = 0
        If contentType.StartsWith("multipart/form-data", StringComparison.OrdinalIgnoreCase) Then
            Dim boundary = GetParam(contentType, "boundary")
            If boundary = "" Then Reply(ctx, 400, "Invalid multipart body") : Return
            For Each part In ParseMultipart(body, boundary)
                If part.Name = "message" Then message = Utf8.GetString(part.Data)
                ' The image is only measured here, while LINE Notify also requires it to be a PNG
                ' or JPEG file.
                If part.Name = "imageFile" Then imageBytes = part.Data.Length
            Next
        ElseIf contentType.StartsWith("application/x-www-form-urlencoded", StringComparison.OrdinalIgnoreCase) Then
            For Each pair In Utf8.GetString(body).Split("&"c)
                Dim kv = pair.Split("="c, 2)
                If WebUtility.UrlDecode(kv(0)) = "message" Then message = WebUtility.UrlDecode(If(kv.Length > 1, kv(1), ""))
            Next
        Else
            Reply(ctx, 400, "Unsupported content type") : Return
        End If
        ' Only a missing message is refused, so an empty message= passes and is logged, whereas
        ' LINE Notify rejects an empty message with 400.
        If message Is Nothing Then Reply(ctx, 400, "message: must not be empty") : Return

        Dim escaped = message.Replace("\", "\\").Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n").Replace(vbTab, "\t")
        ' Nothing is delivered to anyone: an accepted request is only appended to the log file.
        Using w As New StreamWriter(LogPath, True, Utf8)
            w.Write($"token={token}{vbTab}message={escaped}{vbTab}image={imageBytes}{vbLf}")
            w.Flush()
        End Using
        Reply(ctx, 200, "ok")
    End Sub

    ' Value of name=value (optionally quoted) in a header like 'multipart/form-data; boundary="x"'.
    Private Function GetParam(header As String, name As String) As String
        For Each piece In header.Split(";"c)
            Dim kv = piece.Trim().Split("="c, 2)
            If kv.Length = 2 AndAlso kv(0).Trim().Equals(name, StringComparison.OrdinalIgnoreCase) Then
                Return kv(1).Trim().Trim(""""c)
            End If
        Next
        Return ""
    End Function

    Private Class Part
        Public Name As String = ""
        Public Data As Byte() = Array.Empty(Of Byte)()
    End Class

    ' Splits the body on CRLF--boundary and returns each part's form name and raw bytes.
    Private Function ParseMultipart(body As Byte(), boundary As String) As List(Of Part)
        Dim parts As New List(Of Part)
        Dim data = Utf8.GetBytes(vbCrLf).Concat(body).ToArray()
        Dim delim = Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary)
        Dim headerEnd = Encoding.ASCII.GetBytes(vbCrLf & vbCrLf)
        Dim pos = IndexOf(data, delim, 0)
        While pos >= 0
            Dim start = pos + delim.Length
            If start + 1 < data.Length AndAlso data(start) = 45 AndAlso data(start + 1) = 45 Then Exit While ' "--" closes
            Dim nextPos = IndexOf(data, delim, start)
            If nextPos < 0 Then Exit While
            Dim hEnd = IndexOf(data, headerEnd, start)
            If hEnd >= 0 AndAlso hEnd < nextPos Then
                Dim p As New Part()
                For Each line In Utf8.GetString(data, start, hEnd - start).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    If line.StartsWith("Content-Disposition:", StringComparison.OrdinalIgnoreCase) Then
                        p.Name = GetParam(line.Substring(20), "name")
                    End If
                Next
                Dim dStart = hEnd + headerEnd.Length
                p.Data = data.Skip(dStart).Take(nextPos - dStart).ToArray()
                parts.Add(p)
            End If
            pos = nextPos
        End While
        Return parts
    End Function

    Private Function IndexOf(hay As Byte(), needle As Byte(), from As Integer) As Integer
        For i = from To hay.Length - needle.Length
            Dim j = 0
            While j < needle.Length AndAlso hay(i + j) = needle(j)
                j += 1
            End While
            If j = needle.Length Then Return i
        Next
        Return -1
    End Function
End Module
