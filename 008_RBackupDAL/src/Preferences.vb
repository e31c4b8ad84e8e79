' Reads the whole Preferences table into a DataTable using the shared DBConnection settings. It
' opens a connection for the single query and disposes it before returning.
Option Strict Off
Imports System.Data.SqlClient

Public Class Preferences
    Public Shared Function GetPreferences() As DataTable
        Dim da As IDbDataAdapter, cmd As IDbCommand, conn As IDbConnection
        Dim DA_Access As New DataAccess()
        conn = Nothing
        cmd = Nothing
        Dim dt As DataTable = Nothing
        Dim ds As DataSet

        Try
            DBConnection.PrepareAll(cmd, conn)
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "Select * From Preferences"
            da = DA_Access.GetAdapter(DBConnection.Provider)
            da.SelectCommand = cmd
            dt = New DataTable
            ds = New DataSet
            da.Fill(ds)
            dt = ds.Tables(0)
            ds = Nothing
        Catch exp As Exception
        Finally
            If Not (conn Is Nothing) Then
                conn.Dispose()
            End If
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If
        End Try
        ' Failures are swallowed rather than rethrown. If PrepareAll or GetAdapter fails, the
        ' caller gets Nothing. If Fill fails after the table is created, the caller gets an empty
        ' DataTable.
        Return dt
    End Function
End Class
