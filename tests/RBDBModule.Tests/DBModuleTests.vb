Imports System.IO
Imports RBDBModule
Imports Xunit

''' <summary>DBModule against the SQL Server stand-in: a database "Sales" in a folder of the test's own.</summary>
Public Class DBModuleTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rbdb-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Db As New DBModule()

    Public Sub New()
        Environment.SetEnvironmentVariable(DataStandIn.Target.SqlServerFolderVariable, Folder)
        Using sales As DataStandIn.Database = DataStandIn.Database.Create("Data Source=127.0.0.1;Initial Catalog=Sales", True)
            sales.Execute("CREATE TABLE Items (ID INTEGER PRIMARY KEY, Name VARCHAR(50), Qty INTEGER)")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    Private Function Scalar(ByVal query As String) As String
        Db.DB_Open("", "Sales", "127.0.0.1", "", "")
        Dim result As String = Db.DB_Execute_Query_Scalar(query, 0, "", Nothing)
        Db.DB_Close()
        Return result
    End Function

    <Fact>
    Public Sub RowsAreInsertedUpdatedAndDeleted()
        Assert.Equal(1, Db.InsertRecordstoDB("INSERT INTO Items (Name, Qty) VALUES ('disk', 1)", "Sales", "127.0.0.1", "", ""))
        Assert.Equal(1, Db.InsertRecordstoDB("INSERT INTO Items (Name, Qty) VALUES ('tape', 2)", "Sales", "127.0.0.1", "sa", "pw"))
        Assert.Equal(2, Db.UpdateRecordstoDB("UPDATE Items SET Qty = Qty + 10", "Sales", "127.0.0.1", "", ""))
        Assert.Equal(1, Db.DeleteRecordstoDB("DELETE FROM Items WHERE Name = 'disk'", "Sales", "127.0.0.1", "", ""))
        Assert.Equal("1", Scalar("SELECT COUNT(*) FROM Items"))
        Assert.Equal("tape", Scalar("SELECT Name FROM Items"))
        Assert.Equal("12", Scalar("SELECT Qty FROM Items"))
        Assert.Null(Scalar("SELECT MAX(Qty) FROM Items WHERE Name = 'disk'"))
    End Sub

    <Fact>
    Public Sub OpenWithAUserLogsInAsThatUser()
        Assert.True(Db.DB_Open("", "Sales", "127.0.0.1", "backup", "pw"))
        Assert.DoesNotContain("integrated security", Db.gConnectionString, StringComparison.OrdinalIgnoreCase)
        Assert.Contains("uid=backup", Db.gConnectionString)
        Db.DB_Close()
    End Sub

    <Fact>
    Public Sub FailedStatementGivesMinusOneAndAFailedOpenZero()
        Assert.Equal(-1, Db.InsertRecordstoDB("INSERT INTO NoSuchTable VALUES (1)", "Sales", "127.0.0.1", "", ""))
        Assert.Equal(0, Db.DeleteRecordstoDB("DELETE FROM Items", "NoSuchDatabase", "127.0.0.1", "", ""))
        Assert.Equal("0", Scalar("SELECT COUNT(*) FROM Items"))
    End Sub

    <Fact>
    Public Sub AConnectionLeftOpenIsReopenedAndAStatementThatCannotRunClosesIt()
        Assert.True(Db.DB_Open("", "Sales", "127.0.0.1", "", ""))
        Assert.True(Db.DB_Open("", "Sales", "127.0.0.1", "", ""))
        Assert.Equal(0, Db.InsertRecordstoDB(Nothing, "Sales", "127.0.0.1", "", ""))
        Assert.Equal(ConnectionState.Closed, Db.DB_SQL_Connection.State)
    End Sub
End Class
