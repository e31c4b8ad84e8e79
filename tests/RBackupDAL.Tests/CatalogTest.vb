Imports System.IO
Imports RBackupDAL
Imports Xunit

' DBConnection holds the provider and connection string in shared fields: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A fresh catalog made from db/catalog.sql, reached through RBackupDAL's own ODBC provider.</summary>
Public MustInherit Class CatalogTest
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "rbdal-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly Dal As New DataAccess()

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Dim connectionString As String = "Driver=SQLite3;Database=" & Path.Combine(Folder, "backup.db")
        DataStandIn.Catalog.Create(connectionString)
        Dal.Provider = EnumProviders.ODBC
        Dal.ConnectionString = connectionString
        Dal.ErrorLogPath = Path.Combine(Folder, "RBackupDAL.log")
        Dal.RBackupDALVersion = "test"
        DBConnection.Provider = EnumProviders.ODBC
        DBConnection.ConnectionString = connectionString
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class
