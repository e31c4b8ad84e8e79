Imports System.IO
Imports RBackupDAL
Imports Xunit

Public Class SetTests
    Inherits CatalogTest

    <Fact>
    Public Sub SetsAreAddedRenamedAndRemovedWithReservedNamesHidden()
        Assert.Equal(1, Dal.GetMaxID("ID", "SetNames"))
        Dal.InsertSet(3, "Documents", 0)
        Dal.InsertSet(2, "vmware", 0)
        Dal.InsertSet(5, "Mail", 1)
        Dal.UpdateSet(3, "Docs", 1, 1, "", "", "")

        Assert.Equal(3, Dal.GetSetID("Docs"))
        Assert.Equal(0, Dal.GetSetID("vmware"))
        Dim names As DataTable = SetNames.GetSetNames()
        Assert.Equal({"Docs", "Mail"}, names.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Name"))).ToArray())
        Assert.Equal(3, CInt(SetNames.GetSetNames_PE().Rows.Cast(Of DataRow)().Single()("ID")))

        Dal.DeleteSet(3)
        Assert.Equal(2, Dal.GetSetCount())
    End Sub
End Class

Public Class PluginTests
    Inherits CatalogTest

    <Fact>
    Public Sub AddedPluginsAreWrittenAndTheAnswerSaysWhether()
        Dal.InsertSet(1, "Mail", 0)
        Dal.BUSetID = 1
        Dal.CreateBackupsetPluginTable()
        Dal.dtPlugin.Rows.Add("ADDED_PLUGINS", "Exchange Server", "", 1, 2, "N", 0)
        Assert.True(Dal.InsertPlugins(Dal.dtPlugin))
        Dal.PopulateAddedPlugins()
        Assert.Equal("Exchange Server", Dal.dtPlugin.Rows.Cast(Of DataRow)().Single()("FileName"))

        ' a table without the columns InsertPlugins reads: the answer is False
        Dim wrong As New DataTable()
        wrong.Columns.Add("FilePath")
        wrong.Rows.Add("ADDED_PLUGINS")
        Assert.False(Dal.InsertPlugins(wrong))
    End Sub
End Class

Public Class ScheduleTests
    Inherits CatalogTest

    Private Sub Save(ByVal setId As Integer, ByVal setDate As Date, ByVal patchMode As Integer, ByVal update As Boolean)
        Dim freq() As Integer = {1, 0, 0, 0, 0, 0}
        Dim days() As Integer = {0, 1, 1, 1, 1, 1, 0}
        Dim start As Date = setDate.AddHours(13.5)
        If update Then
            Dal.UpdateSchedule(setId, 1, freq, days, setDate, start, start, 60, 1, 0, 30, 0, 3, 5, 1, 10, 50, 0, "", "", "", 0, 0, patchMode, 0, "Y")
        Else
            Dal.InsertSchedule(setId, 1, freq, days, setDate, start, start, 60, 1, 0, 30, 0, 3, 5, 1, 10, 50, 0, "", "", "", 0, 0, patchMode, 0, "Y")
        End If
    End Sub

    <Fact>
    Public Sub ScheduleDueTodayIsFoundWithItsDates()
        Dal.InsertSet(1, "Today", 0)
        Dal.InsertSet(2, "Tomorrow", 0)
        Save(1, Today, 0, False)
        Save(2, Today.AddDays(1), 0, False)

        Assert.Equal(1, CInt(Schedule.GetSchedule().Rows.Cast(Of DataRow)().Single()("SetNameID")))
        Assert.Equal(1, Schedule.GetSchedule("1").Rows.Count)
        Dim rs As IDataReader = Dal.ExecSchedule(1)
        Assert.True(rs.Read())
        Assert.Equal(Today.AddHours(13.5), CDate(rs("StartTime")))
        Assert.Equal(Today, rs.GetDateTime(rs.GetOrdinal("SetDate")))
        rs.Close()
    End Sub

    <Fact>
    Public Sub UpdateScheduleSavesPatchMode()
        Dal.InsertSet(1, "Documents", 0)
        Save(1, Today, 0, False)
        Save(1, Today, 2, True)

        Dim ds As New DataSet()
        Dal.FillSchedule(1, ds, Nothing)
        Assert.Equal(2, CInt(ds.Tables(0).Rows(0)("PatchMode")))
    End Sub

    <Fact>
    Public Sub AFailedQueryIsRaisedNotReadAsNoRows()
        ' a catalog without its tables: each query fails
        DBConnection.ConnectionString = "Driver=SQLite3;Database=" & Path.Combine(Folder, "empty.db")
        Assert.ThrowsAny(Of Exception)(Function() Schedule.GetSchedule())
        Assert.ThrowsAny(Of Exception)(Function() SetNames.GetSetNames())
    End Sub
End Class

Public Class FileSelectionTests
    Inherits CatalogTest

    Private Sub Apply(ByVal status As Integer, ByVal ParamArray paths() As String)
        Dim list As New ArrayList()
        For Each p As String In paths
            list.Add(New FileSelection With {.FilePath = p, .IEStatus = status})
        Next
        Dal.IncludeExcludeFile(1, "Documents", list)
    End Sub

    Private Function Rows() As String()
        Dim ds As New DataSet()
        Dal.FillDataset("SELECT FilePath, FileName, Type, Status FROM BackupSet ORDER BY ID", ds)
        Return ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) Path.GetFileName(CStr(r(0))) & "|" & CStr(r(1)) & "|" & CStr(r(2)) & "|" & CStr(r(3))).ToArray()
    End Function

    <Fact>
    Public Sub IncludeAndExcludeWalkTheFoldersAbove()
        Dim data As String = Path.Combine(Folder, "Data")
        Dim reports As String = Path.Combine(data, "Reports")
        Directory.CreateDirectory(reports)
        Dim file As String = Path.Combine(reports, "a.txt")
        System.IO.File.WriteAllText(file, "x")
        Dal.InsertSet(1, "Documents", 0)

        Apply(1, data)
        Apply(1, reports, file)
        Assert.Equal({Path.GetFileName(Folder) & "|Data|2|2"}, Rows())

        Apply(2, file)
        Assert.Equal({Path.GetFileName(Folder) & "|Data|2|2", "Reports|a.txt|3|1"}, Rows())

        Apply(3, file)
        Assert.Equal({Path.GetFileName(Folder) & "|Data|2|2"}, Rows())
    End Sub

    <Fact>
    Public Sub AFolderIsStoredUnderItsOwnParentWhenAnAncestorStartsWithItsName()
        Dim data As String = Path.Combine(Folder, "Datasets", "Data")
        Directory.CreateDirectory(data)
        Dal.InsertSet(1, "Documents", 0)

        Apply(1, data)
        Assert.Equal({"Datasets|Data|2|2"}, Rows())
    End Sub
End Class

Public Class PreferenceTests
    Inherits CatalogTest

    <Fact>
    Public Sub PreferencesAreUpdatedAndReadBack()
        Dal.UpdatePreferences("user", "secret", "1", "2121", "127.0.0.1", "over")
        Assert.True(Dal.SaveClientLocks("locks"))

        Dim row As DataRow = Preferences.GetPreferences().Rows(0)
        Assert.Equal("user", row("FTPLogin"))
        Assert.Equal("2121", row("FTPPort"))
        Assert.Equal("127.0.0.1", row("ServerURL"))
        Assert.Equal("locks", Dal.ReadClientLocks())
    End Sub
End Class

Public Class ErrorLogTests
    Inherits CatalogTest

    <Fact>
    Public Sub FailedStatementIsLoggedAtErrorLogPath()
        Assert.Equal(0, Dal.InsertCommand("INSERT INTO NoSuchTable VALUES (1)"))

        Dim log As String = System.IO.File.ReadAllText(Dal.ErrorLogPath)
        Assert.Contains("test" & vbTab & "[Failure] in Procedure: RBackupDAL.DataAccess.InsertCommand", log)
        Assert.Contains("no such table: NoSuchTable", log)
    End Sub
End Class
