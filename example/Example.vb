' Does the installer's part of one whole restore through clsRestore:
'   mono Example.exe <product> <customer id> <api token> <spath> <wpath> <env> <installation path> <app version> <reason>
Imports ConnectPlusRestore
Imports Newtonsoft.Json.Linq

Module Example
    Function Main(ByVal args As String()) As Integer
        log4net.Config.BasicConfigurator.Configure()
        ' The constructor takes product, customer id, API token, spath, wpath and environment in
        ' that order; CInt throws unless the second argument is a whole number.
        Dim restore As New clsRestore(args(0), CInt(args(1)), args(2), args(3), args(4), args(5))
        Dim appVersion = args(7)

        Dim sync = restore.getLastSyncStatus()
        For Each pair In sync
            Console.WriteLine("last sync {0}: {1}", pair.Key, pair.Value)
        Next
        ' Exit code 1 when the sync lookup reported an error or no backup is available; the tests
        ' show that a product the server lacks gives an "info" entry and no backup.
        If Not restore.is_backup_available OrElse sync.ContainsKey("error") Then Return 1

        Console.WriteLine("SQL version: " & restore.getDBSQLVersion())
        Console.WriteLine("transaction years: " & String.Join(", ", restore.getTranYearList(appVersion)))
        Dim dbs = restore.getDatabaseList(appVersion, args(6))
        For Each db In dbs
            Console.WriteLine("database {0}: type {1}, set {2}, dynamic {3}, years {4}", db.DBName, db.DBType, db.dbSet, db.Is_Dynamic, String.Join(", ", db.tranYears))
        Next

        Dim requestId = CInt(restore.initRestore(appVersion, args(8)))
        Console.WriteLine("restore request: " & requestId)
        Dim sts As KeyValuePair(Of Boolean, String) = Nothing
        ' Polls up to 30 times, a second apart: the first poll answers False with "pending", a
        ' ready request gives True, and "failed" stops early; a timeout or a failure both end in
        ' exit code 1.
        For attempt = 1 To 30
            sts = restore.checkRestoreBackupSts(requestId)
            Console.WriteLine("backup ready: {0}, {1}", sts.Key, sts.Value)
            If sts.Key OrElse sts.Value = "failed" Then Exit For
            Threading.Thread.Sleep(1000)
        Next
        If Not sts.Key Then Return 1

        For Each file In JArray.Parse(sts.Value)
            Dim urlAndMd5 = restore.getDownloadURL(requestId, CStr(file("id")))
            Console.WriteLine("file {0} ({1}): {2} md5 {3}", file("id"), file("dbName"), urlAndMd5(0), urlAndMd5(1))
        Next

        Console.WriteLine("status posted: " & restore.postRestoreStatus(requestId, "success", "restored by the example"))
        ' One millisecond timestamp per database, in the list's order; the tests get False when
        ' fewer stamps than databases are posted.
        Dim stamps = dbs.Select(Function(db) CStr(DateTimeOffset.UtcNow.ToUnixTimeMilliseconds())).ToList()
        Console.WriteLine("timestamps posted: " & restore.postRestoredtimeStamp(requestId, stamps, dbs))
        Return 0
    End Function
End Module
