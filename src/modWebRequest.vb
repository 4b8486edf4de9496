' Sends one HTTP request with a token header and returns the open response plus a reader over its
' body, while recording the numeric status in the shared stCode field for callers to read
' afterwards. Failures return a pair of Nothing values instead of throwing, and each step is
' logged through writeLog.WriteSetupLog.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Module modWebRequest
    Public customerId As String
    Public productName As String
    Public api_token As String
    Public auth_api_key As String
    Public serverpath As String
    Public websyncPath As String
    Public Cp_environment As String

    Public restorePartString As String
    ''' <summary>
    ''' Holds the last HTTP status as text and is reset to "0" at the start of each call, so "0"
    ''' afterwards means no status was received.
    ''' </summary>
    Public stCode As String

    Public stMessage As String

    ''' <summary>
    ''' Key is the response and Value its reader; on success the caller must close them. "json" sets
    ''' application/json for any method, "xml" sets application/xml only for POST and PUT, and other
    ''' values leave ContentType unset.
    ''' </summary>
    Function connectWebRequest(ByVal URL As String, ByVal method As String, ByVal POSTdata As String, ByVal api_auth_key As String, Optional contentType As String = "xml") As KeyValuePair(Of Object, StreamReader)

        stCode = "0"
        Dim request As Net.HttpWebRequest
        Dim response As Net.HttpWebResponse
        Dim textEncoding As New System.Text.UTF8Encoding()
        Dim reader As StreamReader
        Dim responseTimer As Stopwatch

        writeLog.WriteSetupLog("I", "new")
        ' The callback is set process-wide on ServicePointManager, so it governs every later HTTPS
        ' connection, not only this request.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)

        Try
            request = CType(Net.WebRequest.Create(URL), System.Net.HttpWebRequest)
            writeLog.WriteSetupLog("I", "URL - " & URL & vbCrLf & "JSON - " & POSTdata)
            writeLog.WriteSetupLog("I", "API KEY - ********")

            request.Accept = "*/*"
            request.AllowAutoRedirect = True
            request.UserAgent = "http_requester/0.1"
            ' Timeout is in milliseconds, so a request gives up after 100 seconds.
            request.Timeout = 100000

            request.Method = method
            request.Proxy = Nothing
            request.ServicePoint.Expect100Continue = False
            request.Headers.Add("X-User-Authentication-Token", api_auth_key)

            If contentType = "json" Then
                request.ContentType = "application/json"
            End If

            If request.Method = "POST" Or request.Method = "PUT" Then
                If contentType = "xml" Then
                    request.ContentType = "application/xml"
                End If

                ' UTF-8 keeps every character, so the byte count can exceed the character count.
                Dim postBytes As Byte() = textEncoding.GetBytes(POSTdata)
                request.ContentLength = postBytes.Length
                Dim newStream As Stream = request.GetRequestStream()
                newStream.Write(postBytes, 0, postBytes.Length)
                newStream.Close()

            End If

            ' The timer starts after the body is sent, so it measures only the wait for the
            ' response.
            responseTimer = New Stopwatch()
            responseTimer.Start()

            response = CType(request.GetResponse(), System.Net.HttpWebResponse)
            reader = New StreamReader(response.GetResponseStream())
            stCode = CStr(CInt(response.StatusCode))
            responseTimer.Stop()

            ' Milliseconds divided by 1000 gives seconds, e.g. 1500 logs as 1.5.
            writeLog.WriteSetupLog("I", "Response Time taken " & CStr(responseTimer.ElapsedMilliseconds / 1000))

            Return New KeyValuePair(Of Object, StreamReader)(response, reader)

        Catch ex As Net.WebException When ex.Status <> Net.WebExceptionStatus.Timeout
            ' The filter sends timeouts to the general handler below, which alerts the user; other
            ' web errors are only logged here.
            writeLog.WriteSetupLog("I", ex.ToString)
            ' ProtocolError means the server answered with an error status, e.g. 404, stored as
            ' "404" before the error response is closed.
            If (ex.Status = System.Net.WebExceptionStatus.ProtocolError) Then
                Dim err As HttpWebResponse = CType(ex.Response, System.Net.HttpWebResponse)
                stCode = CStr(CInt(err.StatusCode))
                Console.Write("Errorcode: {0}", err.StatusDescription)
                Console.Write("Errorcode: {0}", CInt(err.StatusCode))
                err.Close()

            Else
                Console.Write("Error: {0}", ex.Status)
            End If

            Return New KeyValuePair(Of Object, StreamReader)(Nothing, Nothing)

        Catch ex As Exception
            writeLog.WriteSetupLog("I", ex.ToString)
            ' A matching message writes an "E" entry, which also shows a message box.
            If ex.Message.Contains("The operation has timed out") Then
                writeLog.WriteSetupLog("E", "Unable to connect the cloud server and try again after some time. [ " & ex.Message & " ]")
            Else
                writeLog.WriteSetupLog("E", ex.Message, "ModLicense", "WebRequest")
            End If

            Return New KeyValuePair(Of Object, StreamReader)(Nothing, Nothing)

        Finally
            request = Nothing
            response = Nothing
            textEncoding = Nothing
        End Try
    End Function

    Public Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain,
     ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        ' Accepts the certificate only when no policy errors were reported; any error rejects the
        ' connection.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
End Module
