Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports ConnectPlusRestore
Imports Newtonsoft.Json.Linq
Imports Xunit

' Runs each call of clsRestore against the backup server's stand-in, started here on a free port.
Public Class RestoreTests
    Private Shared ReadOnly url As String = StartServer()

    Private Shared Function StartServer() As String
        ' Port 0 makes the system pick a free port; the probe is stopped so that HttpListener can
        ' bind that port next.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The tag "dev" must match the environment passed in Connect, because the server decrypts
        ' each token with its own tag as the Blowfish key, and another tag gives another key.
        BackupServer.Start(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "customers.json"), "dev")
        Return "http://127.0.0.1:" & port
    End Function

    Private Shared Function Connect(Optional product As String = "Retail", Optional token As String = "token-1001", Optional server As String = Nothing, Optional custid As Integer = 1001) As clsRestore
        server = If(server, url)
        ' The server matches only the end of each path, so the /api/<id> and /sync/<prod> prefixes
        ' built from these templates are accepted.
        Return New clsRestore(product, custid, token, server & "/api/##custid##", server & "/sync/##prod##", "dev")
    End Function

    ''' <summary>Starts a restore request and polls it once; the stand-in has its files ready after that poll.</summary>
    Private Shared Function ReadyRequest(restore As clsRestore) As Integer
        Dim id = CInt(restore.initRestore("5.2.1", "test"))
        ' The first poll of a new request answers False with "pending" and makes the server
        ' prepare one file per database, so the request is ready afterwards.
        Assert.Equal(New KeyValuePair(Of Boolean, String)(False, "pending"), restore.checkRestoreBackupSts(id))
        Return id
    End Function

    <Fact>
    Public Sub BlowFishRoundTrip()
        Dim enc = solbeniaBlowFishEncFromLic.getBlowFishValue("E", "hello", "dev")
        Assert.NotEqual("hello", enc)
        Assert.Equal("hello", solbeniaBlowFishEncFromLic.getBlowFishValue("D", enc, "dev"))
        ' An action other than "E" or "D" gives Nothing.
        Assert.Null(solbeniaBlowFishEncFromLic.getBlowFishValue("X", "hello", "dev"))
    End Sub

    <Fact>
    Public Sub ApiKeyDecryptsToItsJson()
        Dim key = Connect().generateAPIkey(42, "abc", "pos", "dev")
        ' The key is the encrypted JSON with the user as a number, then apiToken and product, in
        ' that order.
        Assert.Equal("{""user"":42,""apiToken"":""abc"",""product"":""pos""}", solbeniaBlowFishEncFromLic.getBlowFishValue("D", key, "dev"))
    End Sub

    <Fact>
    Public Sub LastSyncStatus()
        Dim restore = Connect()
        Dim sync = restore.getLastSyncStatus()
        Assert.Equal("5.2.1", sync("appVersion"))
        Assert.Equal("success", sync("lastSyncStatus"))
        Assert.True(restore.is_backup_available)
    End Sub

    <Fact>
    Public Sub LastSyncStatusErrors()
        ' The server answers 404 for a product missing from the customer's data, which clsRestore
        ' reports as an "info" entry and no backup.
        Dim notProvisioned = Connect("Payroll")
        Assert.True(notProvisioned.getLastSyncStatus().ContainsKey("info"))
        Assert.False(notProvisioned.is_backup_available)
        ' A wrong token finds no customer and gets 401, and an address with no listener fails to
        ' connect; both show up as an "error" entry.
        Assert.True(Connect(token:="wrong").getLastSyncStatus().ContainsKey("error"))
        Assert.True(Connect(server:="http://127.0.0.1:1").getLastSyncStatus().ContainsKey("error"))
    End Sub

    <Fact>
    Public Sub DatabaseList()
        ' A fresh directory, so the dblist.json read below can only come from this call.
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim dbs = Connect().getDatabaseList("5.2.1", dir)
        Assert.Equal({"RetailMaster", "RetailTran2025", "RetailTran2026"}, dbs.Select(Function(d) d.DBName))
        ' Type, set and dynamic flag come back as strings.
        Assert.Equal({"transaction", "1", "True"}, {dbs(2).DBType, dbs(2).dbSet, dbs(2).Is_Dynamic})
        ' Years keep the order of the database's own data; only getTranYearList sorts them,
        ' because the server merges and orders them ascending.
        Assert.Equal({"2026", "2025"}, dbs(2).tranYears)
        Assert.Equal(3, JArray.Parse(File.ReadAllText(Path.Combine(dir, "dblist.json"))).Count)
    End Sub

    <Fact>
    Public Sub TranYearsAndSqlVersion()
        Assert.Equal({"2025", "2026"}, Connect().getTranYearList("5.2.1"))
        Assert.Equal("15.0.2000", Connect().getDBSQLVersion())
    End Sub

    <Fact>
    Public Sub RestoreRequestBecomesReady()
        Dim restore = Connect()
        Dim sts = restore.checkRestoreBackupSts(ReadyRequest(restore))
        Assert.True(sts.Key)
        Assert.Equal({"RetailMaster", "RetailTran2025", "RetailTran2026"}, JArray.Parse(sts.Value).Select(Function(f) CStr(f("dbName"))))
    End Sub

    <Fact>
    Public Sub DownloadUrlServesFileWithItsMd5()
        Dim restore = Connect()
        Dim id = ReadyRequest(restore)
        Dim fileId = CStr(JArray.Parse(restore.checkRestoreBackupSts(id).Value)(0)("id"))
        Dim urlAndMd5 = restore.getDownloadURL(id, fileId)
        ' The download route needs no token; the server hashes the same bytes and gives the MD5 as
        ' lowercase hex without dashes.
        Dim bytes = New WebClient().DownloadData(urlAndMd5(0))
        Assert.Equal(urlAndMd5(1), BitConverter.ToString(MD5.Create().ComputeHash(bytes)).Replace("-", "").ToLower())
    End Sub

    <Fact>
    Public Sub PostedFailedStatusIsAnswered()
        Dim restore = Connect()
        Dim id = ReadyRequest(restore)
        Assert.True(restore.postRestoreStatus(id, "failed", "disk full"))
        ' Once "failed" is posted, polling returns that status with False.
        Assert.Equal(New KeyValuePair(Of Boolean, String)(False, "failed"), restore.checkRestoreBackupSts(id))
    End Sub

    <Fact>
    Public Sub RestoredTimestamps()
        Dim restore = Connect()
        Dim id = ReadyRequest(restore)
        Dim dbs = restore.getDatabaseList("5.2.1", Path.GetTempPath())
        ' Two stamps for three databases give False and three give True, so there must be one
        ' stamp per database.
        Assert.False(restore.postRestoredtimeStamp(id, New List(Of String) From {"100", "200"}, dbs))
        Assert.True(restore.postRestoredtimeStamp(id, New List(Of String) From {"100", "200", "300"}, dbs))
        ' A database name outside ASCII reaches the server as it is.
        Dim cafe = Connect(token:="token-1002", custid:=1002)
        ' The other customer needs its own token and id, since the server checks that the request
        ' belongs to the calling user and product.
        Assert.True(cafe.postRestoredtimeStamp(ReadyRequest(cafe), New List(Of String) From {"100"}, cafe.getDatabaseList("5.1.0", Path.GetTempPath())))
    End Sub
End Class
