' Calls a restore web service for one customer and product and turns each JSON reply into plain
' return values. The constructor fills the base paths and an encrypted API key, and every method
' sends one request through connectWebRequest using them. initRestore yields a request id that the
' status, download and completion methods take as input. The other methods read sync state, the
' database list, transaction years and SQL version. Exceptions are logged and not rethrown, so
' callers see failure as Nothing, 0, -1, False or an "error" or "info" key, depending on the
' method.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class clsRestore

    ''' <summary>
    ''' Starts True and is cleared only by getLastSyncStatus when the sync endpoint answers 417 or
    ''' 204; nothing in this class sets it back.
    ''' </summary>
    Public is_backup_available As Boolean = True

    ''' <summary>
    ''' api_token must be assigned before generateAPIkey is called, or Nothing would be encrypted.
    ''' The templates are filled by literal replacement, e.g. spath "base/##custid##" with Custid 42
    ''' gives "base/42". An exception is logged, and the fields after the failing step stay unset.
    ''' </summary>
    Public Sub New(ByVal product As String, ByVal Custid As Integer, ByVal apitoken As String, ByVal spath As String, ByVal wpath As String, ByVal env As String)
        Try
            customerId = CStr(Custid)
            productName = product
            api_token = apitoken
            auth_api_key = generateAPIkey(Custid, api_token, product, env)
            serverpath = spath.Replace("##custid##", CStr(Custid))
            websyncPath = wpath.Replace("##prod##", product)
        Catch ex As Exception
            WriteSetupLog("E", ex.Message, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The keys describe the outcome: "info" when not provisioned, "error" on no connection or an
    ''' exception, otherwise four sync fields. A reply that is neither 417, 204 nor 200 returns
    ''' Nothing, because the function name is never assigned on that path.
    ''' </summary>
    Public Function getLastSyncStatus() As Dictionary(Of String, String)

        Dim synClientapiRes As KeyValuePair(Of Object, StreamReader)
        Dim objMapList_app As New Dictionary(Of String, String)
        Dim strmRdr As StreamReader

        Try

            Dim sw As New Stopwatch()
            sw.Start()

            ' Uses websyncPath, which holds the product name, rather than serverpath, so this
            ' request goes to the sync service.
            synClientapiRes = connectWebRequest(websyncPath + "/websync/sync/last", "GET", "", auth_api_key, "xml")
            ' stCode is tested before the response key, so a 417 or 204 is reported as "info" even
            ' when the key is Nothing.
            If stCode = "417" Or stCode = "204" Then
                is_backup_available = False
                objMapList_app.Add("info", "Not yet provision done")
                Return objMapList_app
            ElseIf synClientapiRes.Key Is Nothing Then
                objMapList_app.Add("error", "Unable to connect with Server.")
                Return objMapList_app
            Else
                WriteSetupLog("I", synClientapiRes.Key.StatusCode, "", "")
                If synClientapiRes.Key.StatusCode = HttpStatusCode.OK Then
                    strmRdr = synClientapiRes.Value
                    Dim sJSON As String = strmRdr.ReadToEnd
                    strmRdr.Close()
                    WriteSetupLog("I", sJSON, "", "")

                    Dim jObj_app = JObject.Parse(sJSON)
                    objMapList_app.Add("appVersion", CStr(jObj_app.Item("appVersion")))
                    objMapList_app.Add("dbVersion", CStr(jObj_app.Item("dbVersion")))
                    objMapList_app.Add("lastSuccessfulSyncTimestamp", CStr(jObj_app.Item("lastSuccessfulSyncTimestamp")))
                    objMapList_app.Add("lastSyncStatus", CStr(jObj_app.Item("lastSyncStatus")))
                    ' Assigning to the function name sets the result without leaving, so the
                    ' timing below is still logged.
                    getLastSyncStatus = objMapList_app
                End If
            End If

            sw.Stop()
            ' Division by 1000 is floating-point, e.g. 1530 ms is logged as 1.53.
            WriteSetupLog("I", "sync status API Time taken" & (sw.ElapsedMilliseconds / 1000), "", "")
        Catch ex As Exception
            objMapList_app.Add("error", ex.Message)
            ' A message containing "object" in any case, such as a null-reference message, is
            ' logged as a fixed server-unreachable notice instead of the raw text; several methods
            ' below repeat this test.
            If ex.Message.ToUpper.Contains("OBJECT") Then
                WriteSetupLog("E", "EvveVo server is currently unreachable. Kindly try again after sometime.", "", "")
            Else
                WriteSetupLog("E", ex.Message, "", "")
            End If
            Return objMapList_app
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on a non-OK status or any exception. Id is never filled.
    ''' </summary>
    Public Function getDatabaseList(ByVal setup_file_version As String, installationPath As String) As List(Of DbList)
        Try
            ' Example: serverpath "base/42", customer "42", product "P" and version "1.0" give
            ' base/42/restore/user/42/product/P/databases?appVersion=1.0.
            Dim requestUrl As String = serverpath + "/restore/user/" + customerId + "/product/" + productName + "/databases?appVersion=" + setup_file_version

            Dim sw As New Stopwatch()
            sw.Start()

            Dim returnList As New List(Of DbList)()
            Dim dataApiResponse = connectWebRequest(requestUrl, "GET", "", auth_api_key, "xml")
            ' A Nothing Key, when no connection was made, throws here and ends in the catch.
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                Dim strmRdr As StreamReader = dataApiResponse.Value
                Dim sJSON As String = strmRdr.ReadToEnd
                strmRdr.Close()

                Dim jsonArray As JArray = JArray.Parse(sJSON)
                ' The file is written before mapping, so it exists even if a later element throws.
                ' It is re-serialized compactly, and any existing file is overwritten.
                System.IO.File.WriteAllText(installationPath + "\dblist.json", JsonConvert.SerializeObject(jsonArray))

                For Each item As JToken In jsonArray
                    Dim dbList As New DbList
                    dbList.DBName = CStr(item.Item("dbName"))
                    dbList.DBType = CStr(item.Item("type"))
                    dbList.dbSet = CStr(item.Item("dbSet"))
                    dbList.Is_Dynamic = CStr(item.Item("isDynamic"))
                    dbList.tranYears = New List(Of String)
                    ' If an element lacks tranYears, this is Nothing and the loop below throws, so
                    ' the whole list is lost and Nothing is returned.
                    Dim trans As JArray = item.Item("tranYears")
                    For Each tran As JToken In trans
                        dbList.tranYears.Add(CStr(tran))
                    Next
                    returnList.Add(dbList)
                Next

                getDatabaseList = returnList
            End If

            sw.Stop()
            WriteSetupLog("I", "init Restore API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
        Catch ex As Exception
            WriteSetupLog("E", ex.Message, "", "")
        End Try
    End Function


    ''' <summary>
    ''' Returns an empty list on a non-OK status, but Nothing when an exception is caught, since the
    ''' catch block has no Return.
    ''' </summary>
    Public Function getTranYearList(ByVal setup_file_version As String) As List(Of String)
        Dim returnList As New List(Of String)
        Try
            Dim sw As New Stopwatch()
            sw.Start()
            Dim requestUrl As String = serverpath + "/restore/user/" + customerId + "/product/" + productName + "/tran-years?appVersion=" + setup_file_version

            Dim dataApiResponse = connectWebRequest(requestUrl, "GET", "", auth_api_key, "xml")
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                Dim strmRdr As StreamReader = dataApiResponse.Value
                Dim sJSON As String = strmRdr.ReadToEnd
                strmRdr.Close()

                Dim jsonArray As JArray = JArray.Parse(sJSON)

                Dim i As Integer = 0
                ' Walks indexes 0 to Count-1 in server order, e.g. Count 3 adds items 0, 1 and 2;
                ' an empty array adds nothing.
                Do Until i > jsonArray.Count - 1
                    returnList.Add(CStr(jsonArray.Item(i)))
                    i += 1
                Loop
            End If

            sw.Stop()
            WriteSetupLog("I", "Tran year API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
            Return returnList
        Catch ex As Exception
            If ex.Message.ToUpper.Contains("OBJECT") Then
                WriteSetupLog("E", "EvveVo server is currently unreachable. Kindly try again after sometime.", "", "")
            Else
                WriteSetupLog("E", ex.Message, "", "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns True only on 200 OK. Any other status reaches the end and returns False, the Boolean
    ''' default, and an exception returns False without being logged. The product segment is
    ''' lower-cased here, unlike in the GET methods.
    ''' </summary>
    Public Function postRestoreStatus(ByVal requestid As Integer, ByVal status As String, ByVal remarks As String) As Boolean
        Try
            Dim sw As New Stopwatch()
            sw.Start()
            Dim requestUrl As String = serverpath + "/restore/user/" + customerId + "/product/" + productName.ToLower() + "/request/" & CStr(requestid) & "/status"
            Dim jsonInpData As New JObject()
            jsonInpData("status") = status
            jsonInpData("remarks") = remarks

            Dim dataApiResponse = connectWebRequest(requestUrl, "POST", jsonInpData.ToString, auth_api_key, "json")
            sw.Stop()
            WriteSetupLog("I", "post Restored status API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                dataApiResponse.Value.Close()
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on a non-OK status. It also returns Nothing when dbInfo is absent: the
    ''' nested lookup then throws on Nothing, and the catch logs the unreachable notice.
    ''' </summary>
    Public Function getDBSQLVersion() As String
        Try
            Dim requestUrl As String = serverpath + "/restore/user/" + customerId + "/product/" + productName + "/metadata"

            Dim sw As New Stopwatch()
            sw.Start()
            Dim dataApiResponse = connectWebRequest(requestUrl, "GET", "", auth_api_key, "json")
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                Dim strmRdr As StreamReader = dataApiResponse.Value
                Dim sJSON As String = strmRdr.ReadToEnd
                strmRdr.Close()

                Dim jObject_app As JObject = JObject.Parse(sJSON)
                getDBSQLVersion = CStr(jObject_app.Item("dbInfo").Item("sqlVersion"))
            End If
            sw.Stop()
            WriteSetupLog("I", "init Restore API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
        Catch ex As Exception
            If ex.Message.ToUpper.Contains("OBJECT") Then
                WriteSetupLog("E", "EvveVo server is currently unreachable. Kindly try again after sometime.", "", "")
            Else
                WriteSetupLog("E", ex.Message, "", "")
            End If
        End Try
    End Function

    ''' <summary>
    ''' A non-OK status returns 0, the Long default, while an exception returns -1, so callers can
    ''' tell the two apart.
    ''' </summary>
    Public Function initRestore(ByVal setup_file_version As String, Optional reason As String = "") As Long
        Try
            Dim requestUrl As String = serverpath + "/restore/user/" + customerId + "/product/" + productName + "/initiate?appVersion=" + setup_file_version
            Dim sw As New Stopwatch()
            sw.Start()
            Dim jsonReq As New JObject
            jsonReq("reason") = reason

            Dim dataApiResponse = connectWebRequest(requestUrl, "POST", jsonReq.ToString, auth_api_key, "json")
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                Dim strmRdr As StreamReader = dataApiResponse.Value
                Dim sJSON As String = strmRdr.ReadToEnd
                strmRdr.Close()

                Dim jObject_app As JObject = JObject.Parse(sJSON)
                initRestore = CLng(jObject_app.Item("requestId"))
            End If
            sw.Stop()
            WriteSetupLog("I", "init Restore API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
        Catch ex As Exception
            If ex.Message.ToUpper.Contains("OBJECT") Then
                WriteSetupLog("E", "EvveVo server is currently unreachable. Kindly try again after sometime.", "", "")
            Else
                WriteSetupLog("E", ex.Message, "", "")
            End If
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Maps the status, ignoring case: "pending" or "lock_acquired" give (False, "pending"),
    ''' "failed" gives (False, "failed"), and any other value gives (True, restoreFile). A non-OK
    ''' reply or an exception returns the default pair (False, Nothing).
    ''' </summary>
    Public Function checkRestoreBackupSts(ByVal requestid As Long) As KeyValuePair(Of Boolean, String)
        Try
            Dim sw As New Stopwatch()
            sw.Start()
            Dim requestUrl As String = serverpath + "/restore/user/" + customerId + "/product/" + productName + "/request/" & CStr(requestid)
            Dim dataApiResponse = connectWebRequest(requestUrl, "GET", "", auth_api_key, "xml")
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                Dim strmRdr As StreamReader = dataApiResponse.Value
                Dim sJSON As String = strmRdr.ReadToEnd
                strmRdr.Close()

                Dim jObject_app As JObject = JObject.Parse(sJSON)

                Dim status As String = CStr(jObject_app.Item("status"))
                Dim isdone As Boolean
                Dim returnval As String
                ' A missing status makes ToLower throw, which gives the default pair.
                If status.ToLower = "pending" Or status.ToLower = "lock_acquired" Then
                    isdone = False
                    returnval = "pending"
                ElseIf status.ToLower = "failed" Then
                    isdone = False
                    returnval = "failed"
                Else
                    isdone = True
                    ' A missing restoreFile makes ToString on Nothing throw, so a finished status
                    ' without a file also yields the default pair.
                    returnval = jObject_app.Item("restoreFile").ToString
                End If

                checkRestoreBackupSts = New KeyValuePair(Of Boolean, String)(isdone, returnval)
            End If
            sw.Stop()
            WriteSetupLog("I", "init Restore API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
        Catch ex As Exception
            If ex.Message.ToUpper.Contains("OBJECT") Then
                WriteSetupLog("E", "EvveVo server is currently unreachable. Kindly try again after sometime.", "", "")
            Else
                WriteSetupLog("E", ex.Message, "", "")
            End If
        End Try

    End Function

    ''' <summary>
    ''' Example: custId 42, token "t" and product "P" build
    ''' {"user":42,"apiToken":"t","product":"P"}, which is encrypted with env as the tag. Returns
    ''' Nothing if encryption throws.
    ''' </summary>
    Public Function generateAPIkey(ByVal custId As Long, ByVal apitoken As String, ByVal prodName As String, ByVal env As String) As String
        Try
            Dim jsonstr As String = "{""user"":" + CStr(custId) + ",""apiToken"":""" + apitoken + """,""product"":""" + prodName + """}"
            Return solbeniaBlowFishEncFromLic.getBlowFishValue("E", jsonstr, env)
        Catch ex As Exception
            WriteSetupLog("E", ex.Message, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Returns {downloadUrl, md5}. On a non-OK status both elements are Nothing. An exception
    ''' returns Nothing instead of an array and is logged at level "I".
    ''' </summary>
    Public Function getDownloadURL(ByVal requestid As Integer, ByVal id As String) As String()
        Dim downUrl, md5 As String
        Try
            Dim sw As New Stopwatch()
            sw.Start()
            Dim dataApiResponse = connectWebRequest(serverpath + "/restore/user/" + customerId + "/product/" + productName + "/request/" & CStr(requestid) & "/file/" + id + "/url", "GET", "", auth_api_key, "xml")
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                Dim strmRdr As StreamReader = dataApiResponse.Value
                Dim sJSON As String = strmRdr.ReadToEnd
                strmRdr.Close()
                Dim jObject_app As JObject = JObject.Parse(sJSON)

                downUrl = CStr(jObject_app.Item("downloadUrl"))
                md5 = CStr(jObject_app.Item("md5"))

            End If
            sw.Stop()
            WriteSetupLog("I", "init Restore API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
            WriteSetupLog("I", "Id " + id, "", "")
            Return {downUrl, md5}
        Catch ex As Exception
            WriteSetupLog("I", ex.Message, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Databases are paired with lastts by index, so lastts needs at least dblist.Count entries;
    ''' e.g. two databases with one timestamp throw at index 1 and return False. Returns True only
    ''' on 200 OK.
    ''' </summary>
    Public Function postRestoredtimeStamp(ByVal requestid As Integer, ByVal lastts As List(Of String), ByVal dblist As List(Of DbList)) As Boolean
        Try
            Dim sw As New Stopwatch()
            sw.Start()
            Dim requestUrl As String = serverpath + "/restore/user/" + customerId + "/product/" + productName.ToLower() + "/request/" & CStr(requestid) & "/complete"

            Dim dbSyncTs As New JArray()

            ' Each entry sends fromTs 0 and toTs as the string given, e.g. (db "A", "123") becomes
            ' {"dbName":"A","fromTs":0,"toTs":"123"}.
            For i = 0 To dblist.Count - 1
                Dim jsonDb = New JObject(
                    New JProperty("dbName", dblist(i).DBName),
                    New JProperty("fromTs", 0),
                    New JProperty("toTs", lastts(i))
                        )

                dbSyncTs.Add(jsonDb)

            Next


            ' syncTimestamp is local time in 24-hour form, so 2:05 pm is written as 14:05:00.
            Dim jsonreq As New JObject(
                  New JProperty("dbSyncTs", dbSyncTs),
                  New JProperty("syncTimestamp", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    )
            WriteSetupLog("I", "JSON Data " + jsonreq.ToString, "", "")

            Dim dataApiResponse = connectWebRequest(requestUrl, "PUT", jsonreq.ToString, auth_api_key, "json")
            sw.Stop()
            WriteSetupLog("I", "post Restored timeStamp API Time taken" & (sw.ElapsedMilliseconds / 1000) & "", "", "")
            If dataApiResponse.Key.StatusCode = HttpStatusCode.OK Then
                dataApiResponse.Value.Close()
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
