' Stand-in for the backup server that clsRestore calls over HTTP, not the real service: only the
' routes the library calls, answered from a JSON file of customers, on the framework's HttpListener.
'   mono BackupServer.exe <port> <customers.json> <env tag>
' Each request's X-User-Authentication-Token is decrypted with the licence component's stand-in.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module BackupServer
    Private Class RestoreRequest
        Public User, Product, Status As String
        Public Files As New JArray()
    End Class

    Private customers As JArray
    Private envTag, baseUrl As String
    Private ReadOnly requests As New List(Of RestoreRequest)
    Private ReadOnly fileBytes As New Dictionary(Of String, Byte())

    Public Sub Main(ByVal args As String())
        Start(CInt(args(0)), args(1), args(2))
        Console.WriteLine("Backup server stand-in listening on " & baseUrl)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Starts answering on 127.0.0.1:port on a background thread.</summary>
    Public Sub Start(ByVal port As Integer, ByVal dataFile As String, ByVal tag As String)
        customers = CType(JObject.Parse(IO.File.ReadAllText(dataFile))("customers"), JArray)
        envTag = tag
        baseUrl = "http://127.0.0.1:" & port & "/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(baseUrl)
        listener.Start()
        Dim worker As New Threading.Thread(Sub()
                                               Do
                                                   Answer(listener.GetContext())
                                               Loop
                                           End Sub)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub Answer(ByVal ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim body = New IO.StreamReader(req.InputStream).ReadToEnd()
        Dim code As Integer, stored As String = "", reply As Byte() = Nothing
        Try
            code = Route(req.HttpMethod, req.Url.AbsolutePath, req.Headers("X-User-Authentication-Token"), body, reply, stored)
        Catch ex As Exception
            code = 400
            stored = ex.Message
        End Try
        Console.WriteLine("{0} {1} -> {2} {3}", req.HttpMethod, req.Url.PathAndQuery, code, stored)
        ctx.Response.StatusCode = code
        If reply IsNot Nothing Then ctx.Response.OutputStream.Write(reply, 0, reply.Length)
        ctx.Response.Close()
    End Sub

    Private Function Route(ByVal method As String, ByVal path As String, ByVal token As String, ByVal body As String, ByRef reply As Byte(), ByRef stored As String) As Integer
        ' The download URL handed out by .../file/{fileId}/url needs no token.
        Dim m = Regex.Match(path, "/files/(\d+/[^/]+)$")
        If m.Success Then Return If(fileBytes.TryGetValue(m.Groups(1).Value, reply), 200, 404)

        Dim claims As JObject
        Try
            claims = JObject.Parse(New Ray_Subscrib.clsLicence().DecryptBlowFishToString(token, envTag))
        Catch
            Return 401
        End Try
        Dim user = CStr(claims("user")), prodName = CStr(claims("product"))
        Dim customer = customers.FirstOrDefault(Function(c) CStr(c("user")) = user AndAlso CStr(c("apiToken")) = CStr(claims("apiToken")))
        If customer Is Nothing Then Return 401
        Dim product = CType(customer("products"), JObject).GetValue(prodName, StringComparison.OrdinalIgnoreCase)
        Dim result As JToken = Nothing

        If path.EndsWith("/websync/sync/last") AndAlso method = "GET" Then
            If product Is Nothing Then Return 404
            If product("lastSync").Type = JTokenType.Null Then Return 417
            result = product("lastSync")
        Else
            m = Regex.Match(path, "/restore/user/([^/]+)/product/([^/]+)/(?:(databases|tran-years|metadata|initiate)|request/(\d+)(?:/(status|complete)|/file/([^/]+)/(url))?)$")
            If Not m.Success Then Return 404
            If m.Groups(1).Value <> user OrElse Not m.Groups(2).Value.Equals(prodName, StringComparison.OrdinalIgnoreCase) Then Return 401
            If product Is Nothing Then Return 404
            Dim dbs = CType(product("databases"), JArray)
            Dim action = method & " " & m.Groups(3).Value & m.Groups(5).Value & m.Groups(7).Value
            Dim id = If(m.Groups(4).Success, CInt(m.Groups(4).Value), 0)
            Dim r = If(id >= 1 AndAlso id <= requests.Count, requests(id - 1), Nothing)
            If id > 0 AndAlso (r Is Nothing OrElse r.User <> user OrElse Not r.Product.Equals(prodName, StringComparison.OrdinalIgnoreCase)) Then Return 404

            Select Case action
                Case "GET databases"
                    result = dbs
                Case "GET tran-years"
                    result = New JArray(dbs.SelectMany(Function(d) d("tranYears").Values(Of String)()).Distinct().OrderBy(Function(y) y))
                Case "GET metadata"
                    result = New JObject(New JProperty("dbInfo", New JObject(New JProperty("sqlVersion", product("sqlVersion")))))
                Case "POST initiate"
                    requests.Add(New RestoreRequest With {.User = user, .Product = prodName, .Status = "pending"})
                    result = New JObject(New JProperty("requestId", requests.Count))
                    stored = "request " & requests.Count & ", reason: " & CStr(JObject.Parse(body)("reason"))
                Case "GET " ' .../request/{id}
                    If r.Status = "pending" Then
                        ' Answered "pending" once while one file per database is prepared.
                        result = New JObject(New JProperty("status", "pending"), New JProperty("restoreFile", New JArray()))
                        For Each db In dbs
                            Dim fileId = CStr(r.Files.Count + 1)
                            fileBytes(id & "/" & fileId) = Encoding.UTF8.GetBytes(db.ToString(Formatting.None))
                            r.Files.Add(New JObject(New JProperty("id", fileId), New JProperty("dbName", db("dbName"))))
                        Next
                        r.Status = "ready"
                    Else
                        result = New JObject(New JProperty("status", r.Status), New JProperty("restoreFile", r.Files))
                    End If
                Case "GET url"
                    Dim key = id & "/" & m.Groups(6).Value
                    If Not fileBytes.ContainsKey(key) Then Return 404
                    Using md5 As MD5 = MD5.Create()
                        result = New JObject(New JProperty("downloadUrl", baseUrl & "files/" & key),
                                             New JProperty("md5", BitConverter.ToString(md5.ComputeHash(fileBytes(key))).Replace("-", "").ToLower()))
                    End Using
                Case "POST status"
                    Dim posted = JObject.Parse(body)
                    r.Status = CStr(posted("status"))
                    stored = "request " & id & " status " & r.Status & ", remarks: " & CStr(posted("remarks"))
                Case "PUT complete"
                    Dim done = JObject.Parse(body)
                    For Each ts In done("dbSyncTs")
                        If Not dbs.Any(Function(d) CStr(d("dbName")) = CStr(ts("dbName"))) Then
                            stored = "unknown database " & CStr(ts("dbName"))
                            Return 400
                        End If
                    Next
                    r.Status = "completed"
                    stored = "request " & id & " completed: " & done.ToString(Formatting.None)
                Case Else
                    Return 404
            End Select
        End If
        If result IsNot Nothing Then reply = Encoding.UTF8.GetBytes(result.ToString(Formatting.None))
        Return 200
    End Function
End Module
