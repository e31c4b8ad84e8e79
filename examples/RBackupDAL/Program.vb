' Example of 008 RBackupDAL, doing the caller's part: sets the provider and connection string on both holders (DataAccess
' and DBConnection), adds a backup set, gives it a schedule, includes a folder and excludes a file in it, updates the
' preferences, and prints what it wrote.
'   RBackupDALExample [catalog file]   (default: backup.db in <temp>/RBackupDAL-example, made from db/catalog.sql if missing)
Imports System
Imports System.Data
Imports System.IO
Imports RBackupDAL

Module Program

    Sub Main(args As String())
        Dim folder As String = Path.Combine(Path.GetTempPath(), "RBackupDAL-example")
        Dim catalogFile As String = If(args.Length > 0, Path.GetFullPath(args(0)), Path.Combine(folder, "backup.db"))
        Dim connectionString As String = "Driver=SQLite3;Database=" & catalogFile
        If Not File.Exists(catalogFile) Then DataStandIn.Catalog.Create(connectionString)   ' the installer's part

        Dim dal As New DataAccess()
        dal.Provider = EnumProviders.ODBC
        dal.ConnectionString = connectionString
        dal.ErrorLogPath = Path.Combine(folder, "RBackupDAL.log")
        dal.RBackupDALVersion = "example"
        DBConnection.Provider = EnumProviders.ODBC
        DBConnection.ConnectionString = connectionString

        ' Files to select: <folder>/Documents with a report in it.
        Dim documents As String = Path.Combine(folder, "Documents")
        Directory.CreateDirectory(documents)
        Dim report As String = Path.Combine(documents, "report.txt")
        File.WriteAllText(report, "quarterly report")

        Dim setId As Integer = If(dal.GetSetCount() = 0, 1, dal.GetMaxID("ID", "SetNames"))
        dal.InsertSet(setId, "Documents " & setId, 0)
        Dim freq() As Integer = {1, 0, 0, 0, 0, 0}
        Dim days() As Integer = {0, 1, 1, 1, 1, 1, 0}
        Dim startDate As Date = Today, startTime As Date = Today.AddHours(22)   ' variables: the dates go ByRef
        dal.InsertSchedule(setId, 1, freq, days, startDate, startTime, startTime, 60, 1, 0, 30, 0, 3, 5, 1, 10, 50, 0, "", "", "", 0, 0, 0, 0, "Y")
        Dim selection As New ArrayList()
        selection.Add(New FileSelection With {.FilePath = documents, .IEStatus = 1})
        selection.Add(New FileSelection With {.FilePath = report, .IEStatus = 2})
        dal.IncludeExcludeFile(setId, "Documents " & setId, selection)
        dal.UpdatePreferences("backup", "secret", "1", "21", "127.0.0.1", "")

        Console.WriteLine("Catalog: " & catalogFile)
        Print("Sets", SetNames.GetSetNames(), "ID", "Name", "BUType")
        Print("Schedules due today", Schedule.GetSchedule(), "SetNameID", "Frequency", "SetDate", "StartTime")
        Dim chosen As New DataTable()
        chosen.Load(dal.ExecBackupSet(setId))
        Print("Selection of set " & setId & " (Status 2 included, 1 excluded)", chosen, "FilePath", "FileName", "Status")
        Print("Preferences", Preferences.GetPreferences(), "FTPLogin", "ServerURL", "FTPPort", "Authentication")
    End Sub

    Private Sub Print(ByVal title As String, ByVal table As DataTable, ByVal ParamArray columns() As String)
        Console.WriteLine()
        Console.WriteLine(title & ":")
        For Each row As DataRow In table.Rows
            Console.WriteLine("  " & String.Join("  ", Array.ConvertAll(columns, Function(c) c & "=" & Convert.ToString(row(c)))))
        Next
    End Sub

End Module
