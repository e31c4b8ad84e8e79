' Reads backup set definitions. GetSetNames and GetSetNames_PE read the SetNames table minus three
' excluded names, and GetBackupSets reads the BackupSet table. Each opens a connection through
' DBConnection.PrepareAll, fills a DataSet, disposes the connection and command in Finally, and
' returns a copy of the first table. Errors are rethrown after that cleanup. CreateSetTable is the
' one instance member; it builds an empty in-memory table with a fixed schema in the public dtSet
' field and touches no database.
Option Strict Off
Imports System.Data.SqlClient
Public Class SetNames
    ''' <summary>
    ''' Holds Nothing until CreateSetTable runs; each call replaces it with a fresh empty table and
    ''' discards any rows added before.
    ''' </summary>
    Public dtSet As DataTable

    Public Sub CreateSetTable()
        dtSet = New DataTable("SetNames")
        ' Any failure while adding columns is ignored, which would leave dtSet with only the
        ' columns added up to that point.
        Try
            Dim col As New DataColumn("ID")
            ' Setting DataType from the resolved System type gives each column a typed value
            ' instead of the DataColumn default of String.
            col.DataType = System.Type.GetType("System.Int32")
            dtSet.Columns.Add(col)
            col = New DataColumn("SetName")
            col.DataType = System.Type.GetType("System.String")
            dtSet.Columns.Add(col)
            col = New DataColumn("BUType")
            col.DataType = System.Type.GetType("System.Int32")
            dtSet.Columns.Add(col)

            col = New DataColumn("AutoSelect")
            col.DataType = System.Type.GetType("System.Boolean")
            dtSet.Columns.Add(col)

            col = New DataColumn("SQLInstance")
            col.DataType = System.Type.GetType("System.String")
            dtSet.Columns.Add(col)

            col = New DataColumn("SQLUser")
            col.DataType = System.Type.GetType("System.String")
            dtSet.Columns.Add(col)

            col = New DataColumn("SQLPass")
            col.DataType = System.Type.GetType("System.String")
            dtSet.Columns.Add(col)
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function GetSetNames() As DataTable
        Dim da As IDbDataAdapter, cmd As IDbCommand, conn As IDbConnection, DA_Access As New DataAccess()
        conn = Nothing
        cmd = Nothing
        Dim dt As DataTable = Nothing
        Dim ds As DataSet

        Try
            DBConnection.PrepareAll(cmd, conn)
            cmd.CommandType = CommandType.Text
            ' The bracketed [Name] column is filtered by the NOT IN list, and the remaining rows
            ' come back in ascending ID order.
            cmd.CommandText = "Select * From SetNames WHERE [Name] NOT IN ('vmware','Full Image Backup','hyper-v') Order By ID"
            da = DA_Access.GetAdapter(DBConnection.Provider)
            da.SelectCommand = cmd
            dt = New DataTable
            ds = New DataSet
            da.Fill(ds)
            dt = ds.Tables(0)
            ds = Nothing
        Catch exp As Exception
            ' A database that is missing or unreachable surfaces to the caller as an exception
            ' here, not as an empty table.
            Throw
        Finally
            If Not (conn Is Nothing) Then
                conn.Dispose()
            End If
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try
        ' Copy hands back a new table with the same schema and rows, detached from the local
        ' DataSet.
        Return dt.Copy
    End Function

    'SetNames retrieved for the Preinstall environment (26581)
    Public Shared Function GetSetNames_PE() As DataTable
        Dim da As IDbDataAdapter, cmd As IDbCommand, conn As IDbConnection, DA_Access As New DataAccess()
        conn = Nothing
        cmd = Nothing
        Dim dt As DataTable = Nothing
        Dim ds As DataSet

        Try
            DBConnection.PrepareAll(cmd, conn)
            cmd.CommandType = CommandType.Text
            ' Top 1 with ascending ID order returns at most one row, the lowest ID among the sets
            ' not excluded. When no set qualifies, the caller gets an empty table rather than an
            ' error.
            cmd.CommandText = "Select Top 1 * From SetNames WHERE [Name] NOT IN ('vmware','Full Image Backup','hyper-v') Order By ID Asc"
            da = DA_Access.GetAdapter(DBConnection.Provider)
            da.SelectCommand = cmd
            dt = New DataTable
            ds = New DataSet
            da.Fill(ds)
            dt = ds.Tables(0)
            ds = Nothing
        Catch exp As Exception
            Throw
        Finally
            If Not (conn Is Nothing) Then
                conn.Dispose()
            End If
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try
        Return dt.Copy
    End Function

    Public Shared Function GetBackupSets() As DataTable
        Dim da As IDbDataAdapter, cmd As IDbCommand, conn As IDbConnection, DA_Access As New DataAccess()
        conn = Nothing
        cmd = Nothing
        Dim dt As DataTable = Nothing
        Dim ds As DataSet

        Try
            DBConnection.PrepareAll(cmd, conn)
            cmd.CommandType = CommandType.Text
            ' BackupSet is read whole, with no name filter, in ascending ID order.
            cmd.CommandText = "Select * From BackupSet Order By ID"
            da = DA_Access.GetAdapter(DBConnection.Provider)
            da.SelectCommand = cmd
            dt = New DataTable
            ds = New DataSet
            da.Fill(ds)
            dt = ds.Tables(0)
            ds = Nothing
        Catch exp As Exception
            Throw
        Finally
            If Not (conn Is Nothing) Then
                conn.Dispose()
            End If
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try
        Return dt.Copy
    End Function


End Class
