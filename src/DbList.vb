''' <summary>
''' Holds one database entry from the restore list, with its transaction years, filled by
''' getDatabaseList.
''' </summary>
Public Class DbList
    Public Property Id As String
    Public Property DBName As String
    Public Property DBType As String
    Public Property Is_Dynamic As String
    Public Property dbSet As String
    Public Property tranYears As List(Of String)
End Class
